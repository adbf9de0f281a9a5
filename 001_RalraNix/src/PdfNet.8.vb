Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.X509
Imports Org.BouncyCastle.Crypto
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography
Imports System.Net
Imports FreeImageAPI

Partial Public Class PdfNet


#Region "Propiedades"

#End Region





#Region "Firma digital"
    <ComVisible(True)>
    Public Function firmarYEncriptarPDF(ByVal rutaPDF As String, ByVal rutaCertificado As String, ByVal Password As String, ByVal FirmaVisible As Boolean, ByVal passwordEncriptacionPropietario As String, ByVal passwordEncriptacionUsuario As String) As Integer
        If Not validado Then
            m_UltimaExcepcion = Excepciones(10)
            Return 10
        End If
        Dim firmarStreamTimeStampMal As Boolean = False
        Dim Cert As X509Certificate2
        Dim error_TSA As Boolean
        Dim store As X509Store


        Dim CSV_value As String = String.Empty
        If Me.ponerMetadatoCSV OrElse (Me.MostrarTextoPersonalizadoFirmaVisible AndAlso Me.TextoPersonalizadoFirmaVisible.Contains("$CSV$")) Then
            CSV_value = obtenerHashDocumentoYCertificado(rutaCertificado, Password, rutaPDF)
        End If
        If Me.ponerMetadatoCSV Then
            If Not String.IsNullOrEmpty(CSV_value) Then
                Me.oMetaDatos.AnnadirMetaDato(C_TituloMetadatoCSV, CSV_value)
            End If
        End If

        Dim certificadoEnStore As Boolean = True

        If Not File.Exists(rutaCertificado) Then
            certificadoEnStore = False
            Try
                store = New X509Store
                store.Open(OpenFlags.ReadOnly)
                Dim signCerts As X509Certificate2Collection = store.Certificates.Find(X509FindType.FindBySerialNumber, rutaCertificado, False)
                If signCerts.Count > 0 Then
                    Cert = signCerts(0)
                Else
                    m_UltimaExcepcion = Excepciones(9)
                    Return 9
                End If
            Catch ex As Exception
                m_UltimaExcepcion = ex.Message
                Return 500
            Finally
                store.Close()
            End Try
        End If

        Dim error_ocurrido_al_firmar As Integer = 0

        Dim stringTempPdfFirmado As String = rutaPDF + "firmado"
        Dim pdfFirmadoStream As New FileStream(stringTempPdfFirmado, FileMode.Create, FileAccess.Write)

        'Abro el pdf original
        Dim lectorPdf As New PdfReader(rutaPDF, ASCIIEncoding.ASCII.GetBytes(passwordEncriptacionPropietario))
        Dim stamp As PdfStamper = Nothing

        Try
            Dim esPdfAdocument As Boolean = IsPDFADocument(lectorPdf)
            If esPdfAdocument Then
                stamp = PdfStamper.CreateSignature(lectorPdf, pdfFirmadoStream, Chr(0), Nothing, True)
            Else
                stamp = PdfStamper.CreateSignature(lectorPdf, pdfFirmadoStream, Chr(0), Nothing, False)
                stamp.SetEncryption(ASCIIEncoding.ASCII.GetBytes(passwordEncriptacionUsuario), ASCIIEncoding.ASCII.GetBytes(passwordEncriptacionPropietario), PdfWriter.ALLOW_PRINTING, PdfWriter.ENCRYPTION_AES_128)
            End If

            'Meto los metadatos en el pdfAfirmar filestream
            If Not esPdfAdocument Then
                If Me.oMetaDatos.bYaInicializado Then
                    stamp.MoreInfo = Me.oMetaDatos.ObtenerInfo
                    stamp.XmpMetadata = Me.oMetaDatos.ObtenerStream
                End If
            End If
            Dim pk12 As Pkcs12Store
            If certificadoEnStore Then
                pk12 = New Pkcs12Store(New FileStream(rutaCertificado, FileMode.Open, FileAccess.Read), Password.ToCharArray())
            End If
            Dim stAppearance As PdfSignatureAppearance = stamp.SignatureAppearance

            If certificadoEnStore Then
                Dim aliasKey As String
                For Each aliasKey In pk12.Aliases

                    If pk12.IsKeyEntry(aliasKey) Then

                        Exit For
                    End If
                Next
                Dim pKey = pk12.GetKey(aliasKey).Key
                Dim chain As Org.BouncyCastle.Pkcs.X509CertificateEntry() = pk12.GetCertificateChain(aliasKey)
                Dim downLim As Integer = chain.Length - 1
                Dim chainCert As Org.BouncyCastle.X509.X509Certificate() = New Org.BouncyCastle.X509.X509Certificate(downLim) {}
                For k As Integer = 0 To chain.Length - 1
                    chainCert(k) = chain(k).Certificate
                Next

                'Meto los parámetros de la firma del certificado al sign data del stAppearance

                stAppearance.SetCrypto(pKey, chainCert, Nothing, PdfSignatureAppearance.WINCER_SIGNED)
                stAppearance.Reason = m_RazondeFirma
                stAppearance.Location = m_Localizacion

                If FirmaVisible Then
                    If esPdfAdocument Then
                        prepararFirmaVisiblePDFA(lectorPdf, stAppearance)
                        Dim metaDatosSinFirmar As New CMetaDatos(lectorPdf.Info)
                        Dim _csv_value As String = metaDatosSinFirmar.ObtenerMetadato(C_TituloMetadatoCSV)
                        If _csv_value <> "" Then
                            CSV_value = _csv_value
                        End If

                    End If

                    Dim nombrecertificante As String = PdfPKCS7.GetSubjectFields(chainCert(0)).GetField("CN")
                    realizarRectanguloFirmaVisible(stAppearance, nombrecertificante, CSV_value)
                End If
                If usarServicioSelladoTiempo Then
                    Dim timestampPfx As New Pkcs12Store()

                    Dim userName As String = chainCert(downLim).SubjectDN.ToString()

                    Dim certEntry As New X509CertificateEntry(chainCert(downLim))
                    timestampPfx.SetCertificateEntry(userName, certEntry)

                    timestampPfx.SetKeyEntry(userName, New AsymmetricKeyEntry(pKey), {certEntry})

                    Dim rand As Org.BouncyCastle.Security.SecureRandom = New Org.BouncyCastle.Security.SecureRandom()
                    Dim outStream As New MemoryStream()

                    timestampPfx.Save(outStream, Password.ToCharArray(), rand)

                    Dim timestampCert As New X509Certificate2(outStream.ToArray(), Password, X509KeyStorageFlags.PersistKeySet Or X509KeyStorageFlags.Exportable)

                    TSASign.SignHashed(timestampCert, chainCert, stAppearance, WebSelladoTiempo, UsuarioSelladoTiempo, PasswordSelladoTiempo)
                End If

            Else

                'Firma de otro tipo
                Dim dic2 As PdfDictionary = New PdfDictionary()

                Try

                    If Not error_TSA Then

                        'Le paso la cadena del certificado

                        Dim pFreeCaCert As Org.BouncyCastle.[X509].X509CertificateParser = New Org.BouncyCastle.[X509].X509CertificateParser()
                        Dim cadForLoop As Org.BouncyCastle.X509.X509Certificate() = New Org.BouncyCastle.X509.X509Certificate() {pFreeCaCert.ReadCertificate(Cert.RawData)}
                        stAppearance.SetCrypto(Nothing, cadForLoop, Nothing, PdfSignatureAppearance.WINCER_SIGNED)
                        stAppearance.Reason = m_RazondeFirma

                        stAppearance.Location = m_Localizacion
                        If FirmaVisible Then
                            If esPdfAdocument Then
                                prepararFirmaVisiblePDFA(lectorPdf, stAppearance)
                                Dim metaDatosSinFirmar As New CMetaDatos(lectorPdf.Info)
                                Dim _csv_value As String = metaDatosSinFirmar.ObtenerMetadato(C_TituloMetadatoCSV)
                                If _csv_value <> "" Then
                                    CSV_value = _csv_value
                                End If

                            End If

                            Dim nombrecertificante As String = PdfPKCS7.GetSubjectFields(cadForLoop(0)).GetField("CN")
                            realizarRectanguloFirmaVisible(stAppearance, nombrecertificante, CSV_value)
                        End If

                        'Sello del tiempo no incluido
                        If (Not usarServicioSelladoTiempo) Then

                            'Inicio la infomacion de la firma en stAppearance----
                            Dim dicFirmaEstandard As New PdfSignature(PdfName.ADOBE_PPKMS, PdfName.ADBE_PKCS7_SHA1)

                            dicFirmaEstandard.[Date] = New PdfDate(stAppearance.SignDate)
                            dicFirmaEstandard.Name = PdfPKCS7.GetSubjectFields(cadForLoop(0)).GetField("CN")

                            If stAppearance.Reason <> Nothing Then
                                dicFirmaEstandard.Reason = stAppearance.Reason
                            End If

                            If stAppearance.Location <> Nothing Then
                                dicFirmaEstandard.Location = stAppearance.Location
                            End If

                            stAppearance.CryptoDictionary = dicFirmaEstandard
                            Dim csize As Integer = 4000

                            Dim exc As New Hashtable()

                            exc(PdfName.CONTENTS) = csize * 2 + 2

                            stAppearance.PreClose(exc)

                            Dim hash As HashAlgorithm = New SHA1CryptoServiceProvider()
                            Dim randTs2Sign As Stream = stAppearance.RangeStream
                            Dim tam = 0
                            Dim buff As Byte() = New Byte(8192 - 1) {}
                            tam = randTs2Sign.Read(buff, 0, 8192)

                            While tam > 0

                                hash.TransformBlock(buff, 0, tam, buff, 0)

                                tam = randTs2Sign.Read(buff, 0, 8192)
                            End While

                            hash.TransformFinalBlock(buff, 0, 0)
                            Dim pk As Byte() = SignMsg(hash.Hash, Cert, False)

                            Dim outc As Byte() = New Byte(csize - 1) {}

                            Array.Copy(pk, 0, outc, 0, pk.Length)

                            dic2.Put(PdfName.CONTENTS, (New PdfString(outc)).SetHexWriting(True))

                            stAppearance.Close(dic2)


                        Else
                            'La firma de Time Stamp si importa si va incluida o no
                            TSASign.SignHashed(Cert, cadForLoop, stAppearance, WebSelladoTiempo, UsuarioSelladoTiempo, PasswordSelladoTiempo)
                        End If
                    End If
                Catch webex As WebException
                    firmarStreamTimeStampMal = True

                    error_TSA = True


                Catch exc As Exception
                    m_UltimaExcepcion = exc.Message
                    error_TSA = True

                End Try
                Try

                    If certificadoEnStore AndAlso Not usarServicioSelladoTiempo Then
                        stAppearance.Close(dic2)
                    End If

                Catch exc As Exception
                    m_UltimaExcepcion = "No se pudo ejecutar sap.Close(dic2). " + exc.Message
                    error_TSA = True

                End Try

            End If
            If Not error_TSA Then
                Try
                    If Not certificadoEnStore Then
                        System.IO.File.Copy(stringTempPdfFirmado, rutaPDF, True)
                    End If
                Catch


                End Try
            Else
                If firmarStreamTimeStampMal Then
                    m_UltimaExcepcion = Excepciones(11)
                    error_ocurrido_al_firmar = 11
                Else
                    m_UltimaExcepcion = Excepciones(5)
                    error_ocurrido_al_firmar = 5
                End If
            End If
        Catch webex As WebException
            error_TSA = True
            m_UltimaExcepcion = Excepciones(11)
            error_ocurrido_al_firmar = 11
        Catch ex As Exception
            error_TSA = True
            m_UltimaExcepcion = Excepciones(5)
            error_ocurrido_al_firmar = 5
        Finally
            If certificadoEnStore Then
                If (Not usarServicioSelladoTiempo) AndAlso (stamp IsNot Nothing) Then
                    stamp.Close()
                End If
                If Not error_TSA Then
                    System.IO.File.Copy(stringTempPdfFirmado, rutaPDF, True)
                End If
            End If
            Try
                System.IO.File.Delete(stringTempPdfFirmado)
            Catch
                Try
                    pdfFirmadoStream.Close()
                    System.IO.File.Delete(stringTempPdfFirmado)
                Catch exkk As Exception
                End Try
            End Try

        End Try
        m_UltimaExcepcion = Excepciones(error_ocurrido_al_firmar)
        Return error_ocurrido_al_firmar
    End Function
    Public Function SignMsg(ByVal msg As Byte(), ByVal signerCert As X509Certificate2, ByVal detached As Boolean) As Byte()
        Dim infoContenido As New ContentInfo(msg)
        Dim cmsFirmado As New SignedCms(infoContenido, detached)
        Dim firmante As New CmsSigner(signerCert)
        firmante.IncludeOption = X509IncludeOption.EndCertOnly
        cmsFirmado.ComputeSignature(firmante, False)
        Return cmsFirmado.Encode()
    End Function

    Public Function SeleccionarCertificado(ByRef cert As X509Certificate2) As Integer
        Dim store As X509Store
        Try
            store = New X509Store()
            store.Open(OpenFlags.ReadOnly)
            If store.Certificates.Count = 0 Then
                m_UltimaExcepcion = Excepciones(1)
                Return 1
            Else
                cert = X509Certificate2UI.SelectFromCollection(store.Certificates, "Certificados", "Seleccione un certificado", System.Security.Cryptography.X509Certificates.X509SelectionFlag.SingleSelection)(0)
            End If
        Catch ex As Exception
            m_UltimaExcepcion = ex.Message
            Return 500
        Finally
            store.Close()
        End Try
        Return 0
    End Function
#End Region

#Region "PDF"
    Public Function LeerMetadatos(ByVal pdf As String, ByRef metadatos As Hashtable) As Integer
        If Not File.Exists(pdf) Then
            m_UltimaExcepcion = Excepciones(3)
            Return 3
        End If
        Dim reader As New PdfReader(pdf)
        Try
            metadatos = reader.Info
        Catch ex As Exception
            m_UltimaExcepcion = ex.Message
            Return 500
        Finally
            reader.Close()
        End Try
    End Function
    Public Function LeerMetadatos(ByVal pdf As String, ByRef metadatos As CMetaDatos) As Integer
        If Not File.Exists(pdf) Then
            m_UltimaExcepcion = Excepciones(3)
            Return 3
        End If
        Dim reader As New PdfReader(pdf)
        Try
            metadatos = New CMetaDatos(reader.Info)
        Catch ex As Exception
            m_UltimaExcepcion = ex.Message
            Return 500
        Finally
            reader.Close()
        End Try
    End Function
    Public Function AgnadirPalabrasClave(ByVal rutaPdf As String, ByVal strPalabrasClave As String) As Integer
        If Not validado Then
            m_UltimaExcepcion = Excepciones(10)
            Return 10
        End If
        Try
            If String.IsNullOrEmpty(rutaPdf) OrElse Not File.Exists(rutaPdf) Then
                m_UltimaExcepcion = Excepciones(3)
                Return 3
            End If
            If String.IsNullOrEmpty(strPalabrasClave) Then
                m_UltimaExcepcion = Excepciones(6)
                Return 6
            End If
            ' Read input file
            Dim reader As PdfReader
            Try
                reader = New PdfReader(rutaPdf)

            Catch
                m_UltimaExcepcion = Excepciones(7)
                Return 7
            End Try
            If reader.AcroFields IsNot Nothing Then
                If reader.AcroFields.GetSignatureNames() IsNot Nothing AndAlso reader.AcroFields.GetSignatureNames().Count > 0 Then
                    m_UltimaExcepcion = Excepciones(8)
                    Return 8
                End If
            End If
            Dim rutaFicheroFirmadoTemporal As String = Path.GetTempFileName()
            Dim documento As Document = New Document(reader.GetPageSizeWithRotation(1), 18, 18, 18, 18)
            Dim copy As PdfWriter = PdfWriter.GetInstance(documento, New FileStream(rutaFicheroFirmadoTemporal, FileMode.Create))
            documento.AddKeywords(strPalabrasClave)
            documento.Open()

            Dim contenido As PdfContentByte = copy.DirectContent


            Dim raiz As PdfOutline = contenido.RootOutline
            Dim n As Integer = reader.NumberOfPages


            For i As Integer = 1 To n
                documento.SetPageSize(reader.GetPageSizeWithRotation(i))
                documento.NewPage()
                Dim page As PdfImportedPage = copy.GetImportedPage(reader, i)
                Dim rotation As Integer = reader.GetPageRotation(i)
                If rotation = 90 Then
                    contenido.AddTemplate(page, 0, -1, 1, 0, 0, reader.GetPageSizeWithRotation(i).Height)
                ElseIf rotation = 270 Then
                    contenido.AddTemplate(page, 0, 1, -1, 0, reader.GetPageSizeWithRotation(i).Width + 60, -30)
                Else
                    contenido.AddTemplate(page, 1, 0, 0, 1, 0, 0)
                End If

                Try
                    Dim dest1 As New PdfDestination(2, i)
                    Dim c As New PdfOutline(contenido.RootOutline, dest1, "grup" + i.ToString())
                    contenido.AddOutline(c, "Name = grup" + i.ToString())
                Catch exep As Exception
                End Try


            Next i

            documento.Close()


            reader.Close()
            copy.Close()
            System.IO.File.Copy(rutaFicheroFirmadoTemporal, rutaPdf, True)
            Try
                System.IO.File.Delete(rutaFicheroFirmadoTemporal)
            Catch exc As Exception
            End Try
        Catch ex As Exception
            m_UltimaExcepcion = ex.Message
            Return 500
        End Try
        Return 0
    End Function
    <ComVisible(True)>
    Public Function firmarYEncriptarPDF(ByVal rutaPDF As String, ByVal rutaCertificado As String, ByVal Password As String, ByVal passwordEncriptacionPropietario As String, ByVal passwordEncriptacionUsuario As String, Optional PDFstream As System.IO.Stream = Nothing) As Integer

        Return firmarYEncriptarPDF(rutaPDF, rutaCertificado, Password, False, passwordEncriptacionPropietario, passwordEncriptacionUsuario, PDFstream)

    End Function

    Private Function ResolverRuta(ByRef ruta As String) As Integer
        If Not (ruta.Contains(":\") Or ruta.Contains(":/")) Then
            If (Not (ruta.StartsWith("\") Or ruta.StartsWith("/"))) Or (ruta.StartsWith(".\") Or ruta.StartsWith("./") Or ruta.StartsWith("..\") Or ruta.StartsWith("../")) Then
                ruta = Path.Combine(My.Application.Info.DirectoryPath, ruta)
            Else
                ruta = My.Application.Info.DirectoryPath + ruta
            End If
        End If
        If (Not Directory.Exists(Path.GetDirectoryName(ruta))) Then
            ruta = Path.Combine(Path.GetTempPath(), Path.GetFileNameWithoutExtension(Path.GetTempFileName()) + ".pdf")
            Return 1
        End If
        Return 0
    End Function
    Public Function ExtraerImagnes(ByVal fuentePdf As String, ByRef ArchivoTiff As String) As Integer
        If Not validado Then
            m_UltimaExcepcion = Excepciones(10)
            Return 10
        End If
        If Not File.Exists(fuentePdf) Then

            m_UltimaExcepcion = Excepciones(4)
            Return 4
        End If
        If (Not Directory.Exists(Path.GetDirectoryName(ArchivoTiff))) Then
            If Not (ArchivoTiff.Contains(":\") Or ArchivoTiff.Contains(":/")) Then
                If (Not (ArchivoTiff.StartsWith("\") Or ArchivoTiff.StartsWith("/"))) Or (ArchivoTiff.StartsWith(".\") Or ArchivoTiff.StartsWith("./") Or ArchivoTiff.StartsWith("..\") Or ArchivoTiff.StartsWith("../")) Then
                    ArchivoTiff = Path.Combine(System.Windows.Forms.Application.StartupPath, ArchivoTiff)
                Else
                    ArchivoTiff = System.Windows.Forms.Application.StartupPath + ArchivoTiff
                End If
            Else
                ArchivoTiff = Path.Combine(Path.GetTempPath(), Path.GetFileNameWithoutExtension(Path.GetRandomFileName()) + ".tif")
            End If
        End If
        Dim coleccionImagenes As List(Of System.Drawing.Image) = ExtractImages(fuentePdf)
        If (Not coleccionImagenes Is Nothing) Then
            Dim multibitmap As FIMULTIBITMAP = FreeImage.OpenMultiBitmap(FREE_IMAGE_FORMAT.FIF_TIFF, ArchivoTiff, True, False, True)
            If Not multibitmap.IsNull Then
                For Each img As System.Drawing.Image In coleccionImagenes
                    Dim fiBitmap As FIBITMAP = FreeImage.CreateFromBitmap(img)
                    If Not fiBitmap.IsNull Then
                        FreeImage.AppendPage(multibitmap, fiBitmap)
                        FreeImage.UnloadEx(fiBitmap)
                    End If
                Next
                FreeImage.CloseMultiBitmapEx(multibitmap)
            End If

        End If
        Return 0
    End Function

    Private Function ExtractImages(sourcePdf As String) As List(Of System.Drawing.Image)
        Dim ColeccionImagenes As New List(Of System.Drawing.Image)
        Dim oRaf As iTextSharp.text.pdf.RandomAccessFileOrArray = Nothing
        Dim oReader As iTextSharp.text.pdf.PdfReader = Nothing
        Dim oPdfObject As PdfObject = Nothing
        Dim oPdfStream As PdfStream = Nothing

        Try
            oRaf = New iTextSharp.text.pdf.RandomAccessFileOrArray(sourcePdf)
            oReader = New iTextSharp.text.pdf.PdfReader(oRaf, Nothing)
            For i As Integer = 0 To oReader.XrefSize - 1
                oPdfObject = oReader.GetPdfObject(i)
                If oPdfObject IsNot Nothing AndAlso oPdfObject.IsStream() Then
                    oPdfStream = DirectCast(oPdfObject, PdfStream)

                    Dim oSubtype As PdfObject = oPdfStream.Get(iTextSharp.text.pdf.PdfName.SUBTYPE)
                    If oSubtype IsNot Nothing AndAlso oSubtype.ToString() = iTextSharp.text.pdf.PdfName.IMAGE.ToString() Then
                        Dim bytes As Byte() = iTextSharp.text.pdf.PdfReader.GetStreamBytesRaw(DirectCast(oPdfStream, iTextSharp.text.pdf.PRStream))

                        If bytes IsNot Nothing Then
                            Try
                                Using ms As New MemoryStream(bytes)
                                    ms.Position = 0
                                    Dim img As System.Drawing.Image = System.Drawing.Image.FromStream(ms)

                                    ColeccionImagenes.Add(img)
                                End Using
                            Catch

                            End Try
                        End If
                    End If
                End If
            Next
            oReader.Close()
            Return ColeccionImagenes
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)

        End Try
        Return Nothing


    End Function
#End Region
    Public Function GetCopyrightMessage() As String
        Return My.Application.Info.ProductName + " " + My.Application.Info.Version.ToString() + vbCrLf + "CopiRight Lorvivex S.L." & vbCrLf & vbCrLf + FreeImage.GetCopyrightMessage()
    End Function
End Class
