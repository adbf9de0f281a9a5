Imports System.Runtime.InteropServices
Imports System.Environment
Imports iTextSharp.text.pdf
Imports iTextSharp.text.xml
Imports iTextSharp.text
Imports System.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.IO
Imports System.Xml
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.X509
Imports Org.BouncyCastle.Cms
Imports Org.BouncyCastle.Pkcs
Imports System.Text
Imports System.Net
Imports System.Drawing
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.Asn1
Imports Microsoft.Win32

Partial Public Class PdfNet

#Region "Acciones Firmar PDF"

    ''' <summary>
    ''' Realiza el proceso de firmado de PDFs, utilizando un certificado y una qass de estandarización de PDFs el ISO32000.
    ''' Se pueden utilizar las propiedades usarServicioSelladoTiempo, WebSelladoTiempo, UsuarioSelladoTiempo, PasswordSelladoTiempo, MostrarTextoPersonalizadoFirmaVisible, TextoPersonalizadoFirmaVisible y OcultarIconoValidacionFirmaVisible, para configurar esta función.
    ''' </summary>
    ''' <param name="rutaPDF">ruta del PDF a firmar</param>
    ''' <param name="rutaCertificado">Dirección de un certificado en disco o un numero de serie de alguno contenido en el almacén de la máquina</param>
    ''' <param name="Password">Contraseña si es un certificado en disco o la contraseña segura del servicio TSA si es usado</param>
    ''' <param name="FirmaVisible">Valor que determina si se pone un rectángulo visible u oculto con la información de firma.</param>
    ''' <returns>0= Ha ido bien. Devuelve un codigo de error en caso de que algo vaya mal</returns>
    ''' <remarks></remarks>
    <ComVisible(True)>
    Public Function firmarPDF(ByVal rutaPDF As String, ByVal rutaCertificado As String, ByVal Password As String, FirmaVisible As Boolean) As Integer

        Dim Respuesta As Integer
        If validado = False Then
            Me.m_UltimaExcepcion = Excepciones(10)
            Respuesta = 10
            GoTo final
        End If
        ' Creamos el Certificado
        Dim x509Certificado As System.Security.Cryptography.X509Certificates.X509Certificate2
        Dim fallo As Boolean
        Dim almacen As X509Store
        Dim pk12 As Pkcs12Store
        Dim [alias] As String

        Dim Error_webEx As Boolean = False
        Dim CSV As String = String.Empty

        If ponerMetadatoCSV OrElse (MostrarTextoPersonalizadoFirmaVisible AndAlso TextoPersonalizadoFirmaVisible.Contains("$CSV$")) Then
            CSV = obtenerHashDocumentoYCertificado(rutaCertificado, Password, rutaPDF)
        End If

        If ponerMetadatoCSV Then
            If Not String.IsNullOrEmpty(CSV) Then
                oMetaDatos.EliminarMetaDato(C_TituloMetadatoCSV)
                oMetaDatos.AnnadirMetaDato(C_TituloMetadatoCSV, CSV)
            End If

        End If

        Dim UsoCertificadoDisco As Boolean = True
        If System.IO.File.Exists(rutaCertificado) = False Then
            UsoCertificadoDisco = False
            ' si no existe el fichero supongo que es un certificado del almacén
            Try
                almacen = New X509Store()
                almacen.Open(OpenFlags.ReadOnly)

                Dim certificateCollection As X509Certificate2Collection = almacen.Certificates.Find( _
                    X509FindType.FindBySerialNumber, rutaCertificado, False)
                If certificateCollection.Count > 0 Then
                    x509Certificado = certificateCollection(0)
                Else
                    Me.m_UltimaExcepcion = Excepciones(9)
                    Respuesta = 9
                    GoTo final
                End If
            Catch ex As Exception
                Me.m_UltimaExcepcion = ex.Message
                Respuesta = 500
                GoTo final
            Finally
                almacen.Close()
            End Try
        End If

        ' Creamos el fichero de salida
        Dim codError As Integer = 0
        Dim rutaFicheroSalida As String = rutaPDF + "firmado"
        Dim outputStream As New FileStream(rutaFicheroSalida, FileMode.Create, FileAccess.Write)
        Dim reader As New PdfReader(rutaPDF)
        Dim stp As PdfStamper

        stp = PdfStamper.CreateSignature(reader, outputStream, vbNullChar, Nothing, True)


        ' Cargamos la paridad de claves de la clase publica y privada del certificad
        Try
            Dim esPDFADocument As Boolean = IsPDFADocument(reader)
            If esPDFADocument = False Then
                If Me.oMetaDatos.bYaInicializado Then
                    stp.MoreInfo = Me.oMetaDatos.ObtenerInfo
                    stp.XmpMetadata = Me.oMetaDatos.ObtenerStream
                End If
            End If
            Dim appearance As PdfSignatureAppearance
            ' Rellenamos la información del apariencia de la firma, esto no tiene mayor trascendencia que informar al autor del documento
            Dim keyEntryFICHERO As AsymmetricKeyParameter
            Dim Certichain As X509CertificateEntry()

            Dim myCertChain As Org.BouncyCastle.X509.X509Certificate()
            If UsoCertificadoDisco Then
                Using fsCertificado As New FileStream(rutaCertificado, FileMode.Open, FileAccess.Read)
                    pk12 = New Pkcs12Store(fsCertificado, Password.ToCharArray())
                End Using
            End If

            appearance = stp.SignatureAppearance

            If UsoCertificadoDisco Then

                For Each [alias] In pk12.Aliases

                    If (pk12.IsKeyEntry([alias])) Then
                        Exit For
                    End If

                Next

                keyEntryFICHERO = pk12.GetKey([alias]).Key
                Certichain = pk12.GetCertificateChain([alias])


                Dim largoCadena As Integer = Certichain.Length - 1
                myCertChain = New Org.BouncyCastle.X509.X509Certificate(largoCadena) {}
                For k As Integer = 0 To Certichain.Length - 1
                    myCertChain(k) = Certichain(k).Certificate
                Next k

                appearance.SetCrypto(keyEntryFICHERO, myCertChain, Nothing, PdfSignatureAppearance.WINCER_SIGNED)

                appearance.Reason = m_RazondeFirma
                appearance.Location = m_Localizacion

                ' Si proceden creamos la firma Visible
                If (FirmaVisible <> Nothing) AndAlso FirmaVisible Then
                    If esPDFADocument Then
                        prepararFirmaVisiblePDFA(reader, appearance)
                        ' Cargamos los metadatos porque en la versión PDF/A ya existen los metadatos y puede que contenga el CSV.
                        Dim OMetaDatos_Pdf As New CMetaDatos(reader.Info)
                        Dim ElCSV As String = OMetaDatos_Pdf.ObtenerMetadato(C_TituloMetadatoCSV)
                        If ElCSV <> "" Then
                            CSV = ElCSV
                        End If
                    End If

                    Dim NombreFirmante As String = PdfPKCS7.GetSubjectFields(myCertChain(0)).GetField("CN")
                    realizarRectanguloFirmaVisible(appearance, NombreFirmante, CSV)
                End If

                If usarServicioSelladoTiempo Then
                    Dim p As New Pkcs12Store()
                    Dim friendlyName As String = myCertChain(0).SubjectDN.ToString()
                    Dim certEntry As New X509CertificateEntry(myCertChain(0))
                    p.SetCertificateEntry(friendlyName, certEntry)
                    p.SetKeyEntry(friendlyName, New AsymmetricKeyEntry(keyEntryFICHERO), New X509CertificateEntry() {certEntry})
                    Dim random As New SecureRandom()


                    ' Pkcsstore as byte array and loaded as X509Certificate2 -> private key is accessible
                    Dim s As New MemoryStream()
                    p.Save(s, Password.ToCharArray(), random)
                    Dim cert As New X509Certificate2(s.ToArray(), Password, X509KeyStorageFlags.Exportable)
                    TSASign.SignHashed(cert, myCertChain, appearance, _
                       WebSelladoTiempo, UsuarioSelladoTiempo, PasswordSelladoTiempo)
                End If

            Else
                Dim dic As New PdfDictionary()
                Try
                    ' ponemos la parte visible de la firma

                    If fallo = False Then

                        Dim certConverter As New X509CertificateParser
                        Dim cc(0) As Org.BouncyCastle.X509.X509Certificate
                        cc(0) = certConverter.ReadCertificate(x509Certificado.RawData)


                        appearance.SetCrypto(Nothing, cc, _
                    Nothing, PdfSignatureAppearance.WINCER_SIGNED)

                        appearance.Reason = m_RazondeFirma
                        appearance.Location = m_Localizacion

                        If (FirmaVisible <> Nothing) AndAlso FirmaVisible Then
                            If esPDFADocument Then
                                prepararFirmaVisiblePDFA(reader, appearance)
                                ' Cargamos los metadatos porque en la versión PDF/A ya existen los metadatos y puede que contenga el CSV.
                                Dim OMetaDatos_Pdf As New CMetaDatos(reader.Info)
                                Dim ElCSV As String = OMetaDatos_Pdf.ObtenerMetadato(C_TituloMetadatoCSV)
                                If ElCSV <> "" Then
                                    CSV = ElCSV
                                End If
                            End If

                            Dim NombreFirmante As String
                            NombreFirmante = PdfPKCS7.GetSubjectFields(cc(0)).GetField("CN")
                            realizarRectanguloFirmaVisible(appearance, NombreFirmante, CSV)
                        End If

                        If usarServicioSelladoTiempo = False Then
                            Dim dic2 As New PdfSignature(PdfName.ADOBE_PPKMS, PdfName.ADBE_PKCS7_SHA1)
                            dic2.Date = New PdfDate(appearance.SignDate)
                            dic2.Name = PdfPKCS7.GetSubjectFields(cc(0)).GetField("CN")
                            If (appearance.Reason <> Nothing) Then dic2.Reason = appearance.Reason
                            If appearance.Location <> Nothing Then dic2.Location = appearance.Location
                            appearance.CryptoDictionary = dic2
                            ' Modificamos ésto para que sea general, se pueda utilizar SHA1 o 256 en la version de la DLL
                            Dim contentEstimated As Integer = 4000
                            Dim exc As New Hashtable()
                            exc(PdfName.CONTENTS) = contentEstimated * 2 + 2
                            appearance.PreClose(exc)

                            Dim hash As HashAlgorithm = New SHA1CryptoServiceProvider()
                            Dim rg As Stream = appearance.RangeStream
                            Dim read As Integer = 0
                            Dim buff(8191) As Byte
                            read = rg.Read(buff, 0, 8192)
                            While (read > 0)
                                hash.TransformBlock(buff, 0, read, buff, 0)
                                read = rg.Read(buff, 0, 8192)
                            End While
                            hash.TransformFinalBlock(buff, 0, 0)
                            ' firmamos el certificado.

                            Dim pk As Byte() = SignMsg(hash.Hash, x509Certificado, detached:=False)
                            Dim outc As Byte() = New Byte(contentEstimated - 1) {}

                            Array.Copy(pk, 0, outc, 0, pk.Length)

                            dic.Put(PdfName.CONTENTS, New PdfString(outc).SetHexWriting(True))
                            appearance.Close(dic)
                        Else
                            TSASign.SignHashed(x509Certificado, cc, appearance, _
                                WebSelladoTiempo, UsuarioSelladoTiempo, PasswordSelladoTiempo)
                        End If

                    End If
                Catch ex As Net.WebException
                    Error_webEx = True
                    fallo = True
                Catch ex As Exception
                    Me.m_UltimaExcepcion = ex.Message
                    fallo = True
                End Try
                Try
                    If UsoCertificadoDisco = True Then
                        If usarServicioSelladoTiempo = False Then
                            appearance.Close(dic)
                        End If
                    End If
                Catch ex As Exception
                    fallo = True
                End Try

            End If
            If fallo = False Then
                ' Copiamos el fichero de salida sobre el inicial
                Try
                    If UsoCertificadoDisco = False Then
                        System.IO.File.Copy(rutaFicheroSalida, rutaPDF, True)
                    End If
                Catch ex As Exception
                    ' El original sigue sin firmar: se devuelve el error.
                    Me.m_UltimaExcepcion = Excepciones(5) + ". " + ex.Message
                    codError = 5
                End Try
            Else
                If Error_webEx Then
                    Me.m_UltimaExcepcion = Excepciones(11)
                    codError = 11
                Else
                    Me.m_UltimaExcepcion = Excepciones(5)
                    codError = 5
                End If


            End If

        Catch webEx1 As System.Net.WebException
            fallo = True
            Me.m_UltimaExcepcion = Excepciones(11)
            codError = 11

        Catch ex As Exception
            fallo = True
            Me.m_UltimaExcepcion = Excepciones(5) + ". " + ex.Message
            codError = 5
        Finally
            If UsoCertificadoDisco = True Then
                If usarServicioSelladoTiempo = False Then
                    stp.Close()
                End If
                ' Copiamos el fichero de salida sobre el inicial
                If fallo = False Then System.IO.File.Copy(rutaFicheroSalida, rutaPDF, True)
            End If

            Try
                System.IO.File.Delete(rutaFicheroSalida)
            Catch
                ' puede pasar que el proceso acabe de liberar el archivo y al borrarlo sigue liberando. Se cierra el flujo y se intenta de nuevo
                Try
                    outputStream.Close()
                    System.IO.File.Delete(rutaFicheroSalida)
                Catch ex2 As Exception
                    ' no hacemos nada si no es posible borrarlo
                End Try
            End Try
        End Try
        ' Los errores ya dejaron su mensaje, que puede llevar el detalle de la excepción.
        If codError = 0 Then Me.m_UltimaExcepcion = Excepciones(codError)
        Return codError
final:
        Return Respuesta
    End Function

    ''' <summary>
    ''' Realiza el proceso de añadir metadatos con código seguro de verificación y metadatos al documentos.
    ''' Y lo convierte al estandard ISO 19005-1
    ''' </summary>
    ''' <param name="rutaPDF">Dirección de fichero que se va a Convertir</param>
    ''' <param name="rutaCertificado">Dirección de un certificado en disco o un numero de serie de alguno contenido en el almacén de la máquina</param>
    ''' <param name="password">Contraseña si es un certificado en disco o NULO si es de almacén.</param>
    ''' <returns>Retorna si ha podido realizarlo o no</returns>
    ''' <remarks></remarks>
    <ComVisible(True)>
    Public Function convertirPDF_A_PDFAconCSVYMetadatos(ByVal rutaPDF As String, ByVal rutaCertificado As String, password As String) As Boolean
        If Not annadirMetadatoCSV(rutaPDF, rutaCertificado, password) Then Return False
        Return convertirPDF_A_PDFA(rutaPDF, True)

    End Function

    ''' <summary>
    ''' Realiza el proceso de convertir el documento al estándar PDF/A llamado también ISO 19005-1.
    ''' Estandarización del documento PDF que permite al usuario que lo use no tener problemas con ficheros corruptos o que no mantengan al misma visualización entre visores.
    ''' </summary>
    ''' <param name="rutaPDF">Ruta del documento que se va a convertir</param>
    ''' <param name="agnadirMetadatosAdicionales">Añadir metadatos a los ya existentes. (No es recomendable)</param>
    ''' <param name="stream"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ComVisible(True)>
    Public Function convertirPDF_A_PDFA(ByVal rutaPDF As String, Optional ByVal agnadirMetadatosAdicionales As Boolean = False, Optional stream As System.IO.Stream = Nothing) As Boolean

        If validado = False Then
            Me.m_UltimaExcepcion = Excepciones(10)
            Return False
        End If
        Dim rutaPDFConvertido As String = rutaPDF + "convertido"
        Try
            Using file As FileStream = New FileStream(rutaPDFConvertido, FileMode.Create, FileAccess.Write, FileShare.None)

                ' Se crea un documento y se establece el modo de compatibilidad PDF/A-1
                Dim doc As New Document()
                Dim pdfCopy As New PdfSmartCopy(doc, file)
                pdfCopy.PDFXConformance = PdfWriter.PDFA1B

                ' Se abre el documento.
                doc.Open()

                ' Creamos el diccionario que almacena la definición del perfil de color
                Dim dictionary As PdfDictionary = New PdfDictionary(PdfName.OUTPUTINTENT)
                dictionary.Put(PdfName.OUTPUTCONDITIONIDENTIFIER, New PdfString("sRGB IEC61966-2.1"))
                dictionary.Put(PdfName.INFO, New PdfString("sRGB IEC61966-2.1"))
                dictionary.Put(PdfName.S, PdfName.GTS_PDFA1)

                ' Se carga el perfil ICC y creamos el flujo.
                Dim ruta As String = Environment.GetFolderPath(SpecialFolder.System)
                Dim icc As ICC_Profile = ICC_Profile.GetInstance(ruta & "\spool\drivers\color\sRGB Color Space Profile.icm")
                Dim destOutput As PdfICCBased = New PdfICCBased(icc)
                destOutput.Remove(PdfName.ALTERNATE)
                dictionary.Put(PdfName.DESTOUTPUTPROFILE, pdfCopy.AddToBody(destOutput).IndirectReference)

                ' Añadimos al catalogo de metadatos y anotamos que es un documento PDF/A
                pdfCopy.ExtraCatalog.Put(PdfName.OUTPUTINTENTS, New PdfArray(dictionary))

                Dim reader As PdfReader
                ' Obtenemos acceso a las paginas de documento  y a su tabla de bookmarks
                If Not IsNothing(stream) Then
                    ' Cargar el pdf de la memoria
                    reader = New PdfReader(stream)
                Else
                    ' Cargar el pdf del disco
                    reader = New PdfReader(rutaPDF)
                End If

                ' Añadimos las paginas
                Dim n As Integer = reader.NumberOfPages
                For page As Integer = 1 To n
                    pdfCopy.AddPage(pdfCopy.GetImportedPage(reader, page))
                Next

                ' Añadimos las marcas
                Dim bookmarks = SimpleBookmark.GetBookmark(reader)
                pdfCopy.Outlines = bookmarks

                ' Generamos nuevo XMP
                pdfCopy.CreateXmpMetadata()

                ' Añadimos metadatos pre-existentes al nuevo XMP
                Dim hayMetadatoCSV As Boolean = False
                Dim strIndice As String = String.Empty
                Dim informacion As Hashtable = reader.Info
                If informacion IsNot Nothing Then
                    For Each i As DictionaryEntry In informacion
                        strIndice = i.Key.ToString
                        pdfCopy.Info.Put(New PdfName(strIndice), New PdfString(i.Value.ToString))
                        If strIndice = C_TituloMetadatoCSV Then hayMetadatoCSV = True
                    Next
                End If
                If oMetaDatos.bYaInicializado Then
                    If agnadirMetadatosAdicionales Then
                        Dim informacionAdicional As Hashtable
                        informacionAdicional = oMetaDatos.ObtenerInfo()
                        If informacionAdicional IsNot Nothing Then
                            For Each k As DictionaryEntry In informacionAdicional
                                strIndice = k.Key.ToString

                                If hayMetadatoCSV Then
                                    If strIndice <> C_TituloMetadatoCSV Then
                                        pdfCopy.Info.Put(New PdfName(strIndice), New PdfString(k.Value.ToString))
                                    End If
                                Else
                                    pdfCopy.Info.Put(New PdfName(strIndice), New PdfString(k.Value.ToString))

                                End If

                            Next
                        End If
                    End If
                End If

                ' Cerramos el documento
                pdfCopy.FreeReader(reader)
                reader.Close()

                doc.Close()

                pdfCopy.Close()
            End Using
            Try
                System.IO.File.Copy(rutaPDFConvertido, rutaPDF, True)
            Catch ex As Exception
                Me.m_UltimaExcepcion = ex.ToString
                Return False
            End Try
        Catch ex As Exception

            Me.m_UltimaExcepcion = ex.ToString
            Return False
        Finally
            ' Se borra el fichero intermedio convertido.
            Try
                System.IO.File.Delete(rutaPDFConvertido)
            Catch ex As Exception
                Me.m_UltimaExcepcion = ex.ToString
            End Try
        End Try
        Return True

    End Function

    Private Function IsPDFADocument(reader As PdfReader) As Boolean
        Dim meta As Byte() = reader.Metadata
        Dim resultado As Boolean = False

        If meta IsNot Nothing Then
            ' Si existen metadatos XMP
            Dim miXmpString As String = Encoding.Default.GetString(meta)
            Dim xmpDocument As XmlDocument

            xmpDocument = New XmlDocument
            xmpDocument.XmlResolver = Nothing
            xmpDocument.LoadXml(miXmpString)

            ' Buscamos tag "pdfaid:conformance" para saber si es PDF/A
            Dim listaNodos As XmlNodeList = xmpDocument.GetElementsByTagName("pdfaid:conformance")
            If listaNodos IsNot Nothing Then
                If listaNodos.Count > 0 Then
                    If listaNodos.Item(0).FirstChild.Value.ToUpper = "A" OrElse listaNodos.Item(0).FirstChild.Value.ToUpper = "B" Then
                        resultado = True
                    End If
                End If
            End If
        End If
        Return resultado
    End Function

    ''' <summary>
    ''' Función de testeo que devuelve Verdadero si es PDF/A 1a o 1b, y Falso en cualquier otro caso.
    ''' </summary>
    ''' <param name="rutaPDF">Ruta del documento que se va a validar</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ComVisible(True)>
    Public Function IsPDFADocument(ByVal rutaPDF As String) As Boolean
        Dim reader As PdfReader
        reader = New PdfReader(rutaPDF)
        Dim resultado As Boolean = IsPDFADocument(reader)
        reader.Close()
        Return resultado
    End Function

    Private Sub prepararFirmaVisiblePDFA(ByVal reader As PdfReader, ByRef sap As PdfSignatureAppearance)
        ' Leer cliente, establecer el tipo de fuente Arial embebida en el servidor
        Dim ruta As String = Environment.GetFolderPath(SpecialFolder.System)
        Dim rutaFuentesComprobar As String = Path.Combine(ruta, "..\Fonts\arial.ttf")
        Dim sysFont As BaseFont = BaseFont.CreateFont(rutaFuentesComprobar, BaseFont.CP1252, BaseFont.EMBEDDED)
        sap.Layer2Font = New iTextSharp.text.Font(sysFont)

        Dim catalog As PdfDictionary = reader.Catalog
        Dim stRoot As PdfObject = catalog.[Get](PdfName.STRUCTTREEROOT)
        Dim markInfo As PdfDictionary = catalog.GetAsDict(PdfName.MARKINFO)
        Dim lang As PdfString = catalog.GetAsString(PdfName.LANG)
        If lang Is Nothing Then
            ' Creamos el diccionario que almacena la definición del perfil de color
            Dim dictionary2 As PdfDictionary = New PdfDictionary(PdfName.OUTPUTINTENT)
            dictionary2.Put(PdfName.OUTPUTCONDITION, New PdfString("sRGB IEC61966-2.1"))
            dictionary2.Put(PdfName.INFO, New PdfString("sRGB IEC61966-2.1"))
            dictionary2.Put(PdfName.S, PdfName.GTS_PDFA1)

            ' Se carga el perfil ICC y creamos el flujo.
            Dim ficheroperfil As String = ruta & "\spool\drivers\color\sRGB Color Space Profile.icm"
            Dim icc As ICC_Profile = ICC_Profile.GetInstance(ficheroperfil)
            Dim destOutput As PdfICCBased = New PdfICCBased(icc)
            destOutput.Remove(PdfName.ALTERNATE)
            dictionary2.Put(PdfName.DESTOUTPUTPROFILE, sap.Stamper.Writer.AddToBody(destOutput).IndirectReference)

            sap.Stamper.Writer.ExtraCatalog.Put(PdfName.OUTPUTINTENTS, New PdfArray(dictionary2))
            catalog.Put(PdfName.OUTPUTINTENTS, New PdfArray(dictionary2))
        End If

    End Sub

    Private Function prepararTextoFirmaVisible(ByRef sap As PdfSignatureAppearance, name As String, CSV As String) As String
        If OcultarIconoValidacionFirmaVisible Then
            sap.Acro6Layers = True
        End If

        If MostrarTextoPersonalizadoFirmaVisible Then
            ' La cadena de texto personalizada solo usa los palabras claves que a continuación se indican y que se elabora con conjuncción de palabras clave y texto normal
            ' $Firmante$ Obtiene el nombre del firmante
            ' $FechaFirma$ Fecha y hora en el formato normal del idioma del sistema
            ' $\n$ Salto de línea
            ' $CSV$ Cadena de caracteres de Validación CSV
            ' $RazonFirma$ Razón de la Firma
            ' $LocalizacionFirma$ Localización de la Firma
            sap.Layer2Text = TextoPersonalizadoFirmaVisible.Replace("$Firmante$", name) _
                                            .Replace("$FechaFirma$", DateTime.Now.ToString("yyyy.MM.dd HH:mm:ss zzz")) _
                                            .Replace("$\n$", vbNewLine) _
                                            .Replace("$CSV$", CSV) _
                                            .Replace("$RazonFirma$", sap.Reason) _
                                            .Replace("$LocalizacionFirma$", sap.Location)
        Else
            sap.Layer2Text = "Firmado Digitalmente por " + name + vbCrLf + "Fecha: " + DateTime.Now.ToString("yyyy.MM.dd HH:mm:ss zzz") + vbCrLf + "Razón: " + sap.Reason + vbCrLf + "Ubicación: " + sap.Location
        End If
        Return sap.Layer2Text
    End Function
#End Region

End Class
