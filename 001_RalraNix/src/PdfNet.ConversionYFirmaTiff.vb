Imports System.Runtime.InteropServices
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports System.Security.Cryptography.X509Certificates
Imports FreeImageAPI
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Pkcs
Imports System.IO
Imports Org.BouncyCastle.Security

Partial Public Class PdfNet
#Region "Propiedades"
#End Region

#Region "Variables miembro"
#End Region

#Region "Funciones de conversión"

    ''' <summary>
    ''' Convierte imágenes  y ficheros de texto a un pdf.
    ''' </summary>
    ''' <param name="ObjVarios">Listado de rutas de ficheros de imagen o texto.</param>
    ''' <param name="rutaPDF">Cadena que representa la ruta donde se va a generar el pdf. Si se asigna en la ruta una carpeta que no existe se creará.</param>
    ''' <returns>Entero que codifica la ejecución.
    ''' 0: Ejecución correcta
    ''' 2: No se ha podido realizar la conversión de uno o varios ficheros
    ''' 10: Fallo de validación
    ''' 500: Error interno.
    ''' </returns>
    <ComVisible(True)> _
    Public Function convertirPDF(ObjVarios() As String, ByRef rutaPDF As String) As Integer
        If Not validado Then
            m_UltimaExcepcion = Excepciones(10)
            Return 10
        End If

        Dim toReturn As Integer = 0
        toReturn = ResolverRuta(rutaPDF)

        ' Creamos el documento con el tamaño de página tradicional.
        Dim doc As New iTextSharp.text.Document(iTextSharp.text.PageSize.A4, 50, 50, 50, 50)
        ' Indicamos donde vamos a guardar el documento
        Dim writer As PdfWriter =
        PdfWriter.GetInstance(doc, New FileStream(rutaPDF, FileMode.Create, FileAccess.Write))

        ' Abrimos el documento.
        doc.Open()
        Dim cb As PdfContentByte = writer.DirectContent
        Dim img As iTextSharp.text.Image

        Try

            For Each rutaArchivo As String In ObjVarios
                ' Si el archivo a convertir es un archivo de imagen.
                If System.IO.File.Exists(rutaArchivo) Then
                    Select Case System.IO.Path.GetExtension(rutaArchivo).ToLower()
                        Case ".txt"
                            ' Para los ficheros de texto basta con leerlos e introducir ese texto en el documento.
                            Dim sr As New StreamReader(rutaArchivo)
                            Try
                                Dim texto As String
                                doc.SetPageSize(iTextSharp.text.PageSize.A4)
                                doc.NewPage()
                                ' Introducimos el texto del archivo en el pdf.
                                texto = sr.ReadToEnd()
                                Dim Textitext As New iTextSharp.text.Paragraph(texto)
                                doc.Add(Textitext)
                                ' Creamos una página nueva.
                                doc.NewPage()
                            Catch
                                toReturn = 2
                            Finally
                                sr.Close()
                            End Try
                        Case ".bmp", ".jpg", ".jpeg", ".png"
                            ' Se carga la imagen.
                            Dim fotoBmp As Bitmap = Nothing
                            Dim mStrm As New MemoryStream
                            Try
                                fotoBmp = New Bitmap(rutaArchivo)
                                ' Se guarda a un objeto MemoryStream.
                                fotoBmp.Save(mStrm, System.Drawing.Imaging.ImageFormat.Png)
                                '' Se convierte en una imagen de iTextSharp.
                                img = iTextSharp.text.Image.GetInstance(mStrm.ToArray())
                                ' Cambiamos el tamaño de página para que sea conforme a la imagen a añadir.
                                doc.SetPageSize(New iTextSharp.text.Rectangle(72 * fotoBmp.Width / fotoBmp.HorizontalResolution, 72 * fotoBmp.Height / fotoBmp.VerticalResolution))
                                ' La página actual sigue vacía, así que NewPage le da este tamaño.
                                doc.NewPage()
                                img.ScalePercent(72 / fotoBmp.HorizontalResolution * 100, 72 / fotoBmp.VerticalResolution * 100)
                                img.SetAbsolutePosition(0, 0)
                                cb.AddImage(img)
                            Catch
                                toReturn = 2
                            Finally
                                If fotoBmp IsNot Nothing Then fotoBmp.Dispose()
                                fotoBmp = Nothing
                            End Try
                            doc.NewPage()
                        Case ".tif", ".tiff" 'Tenemos que comprimir cada página del tiff
                            'La gestion de documentos TIFF de varias páginas presenta muchos problemas.
                            'La extracción de imagen a imagen desde libreria System.Drawing funciona bien para tiff de una sola página.

                            Dim objBmp As Bitmap
                            Try
                                objBmp = New Bitmap(rutaArchivo)
                            Catch
                                ' Un fichero que no se puede decodificar da 2 y se pasa al siguiente.
                                toReturn = 2
                                Continue For
                            End Try
                            Dim frames As Integer = objBmp.GetFrameCount(System.Drawing.Imaging.FrameDimension.Page)
                            Dim frame As Integer

                            'buscamos número de páginas y lo guardamos como frames
                            For frame = 0 To frames - 1

                                Try
                                    'asignamos frame activo para poder utilizarlo en el tratamiento de la imagen
                                    objBmp.SelectActiveFrame(System.Drawing.Imaging.FrameDimension.Page, frame)
                                    Dim byteFrame As New MemoryStream

                                    objBmp.Save(byteFrame, System.Drawing.Imaging.ImageFormat.Png)
                                    ' Se convierte en una imagen de iTextSharp
                                    img = iTextSharp.text.Image.GetInstance(byteFrame.ToArray())
                                    'Cerramos el buffer de memoria y pasamos a la siguiente página
                                    byteFrame.Close()
                                    ' Cambiamos el tamaño de página para que sea conforme a la imagen a añadir.
                                    doc.SetPageSize(New iTextSharp.text.Rectangle(72 * objBmp.Width / objBmp.HorizontalResolution, 72 * objBmp.Height / objBmp.VerticalResolution))
                                    doc.NewPage()
                                    img.ScalePercent(72 / objBmp.HorizontalResolution * 100, 72 / objBmp.VerticalResolution * 100)
                                    img.SetAbsolutePosition(0, 0)
                                    cb.AddImage(img)
                                Catch ex As Exception
                                    toReturn = 2
                                End Try

                                'Creamos una página nueva por cada frame (página)
                                doc.NewPage()
                            Next
                            objBmp.Dispose()
                            objBmp = Nothing

                        Case Else
                            ' Si nos llega cualquier otro tipo de archivo lo añadimos al documento como texto.
                            doc.Add(New iTextSharp.text.Paragraph(rutaArchivo))
                            doc.NewPage()
                    End Select
                Else
                    ' Lo ha recibido como texto.
                    doc.Add(New iTextSharp.text.Paragraph(rutaArchivo))
                    doc.NewPage()
                End If
            Next
        Finally 'liberamos el documento
            doc.Close()
        End Try

        If toReturn <> 500 Then
            m_UltimaExcepcion = Excepciones(toReturn)
        End If

        Return toReturn

    End Function

    ''' <summary>
    ''' Convierte una imagen TIFF a un archivo PDF y lo firma.
    ''' </summary>
    ''' <param name="rutaTiff">Cadena que representa la ruta del fichero Tiff.</param>
    ''' <param name="rutaPDF">Cadena que representa la ruta donde se va a generar el documento. Si se asigna en la ruta una carpeta que no existe se creará.</param>
    ''' <param name="rutCertificado">Cadena que representa la ruta o el número de serie del certificado digital que se va a firmar.</param>
    ''' <param name="password">Cadena que representa el password de acceso al certificador.</param>
    ''' <returns>Entero que codifica la ejecución.
    ''' 0: Ejecución correcta
    ''' 2: No se ha podido realizar la conversión de uno de los ficheros
    ''' 3: Fichero TIFF no encontrado
    ''' 5: Error al obtener información del certificado
    ''' 10: Fallo de validación
    ''' 500: Error interno.
    ''' </returns>
    ''' <history>
    ''' 14/01/2008: Corregido el error de no reservar memoria para el fichero intermedio segun especificaciones de Freeimage.
    ''' </history>
    <ComVisible(True)> _
    Public Function ConvertirYFirmarTiff(ByVal rutaTiff As String, ByRef rutaPDF As String, ByVal rutCertificado As String, ByVal password As String) As Integer
        Return ConvertirYFirmarTiff(rutaTiff, rutaPDF, rutCertificado, password, False)

    End Function

    ''' <summary>
    ''' Convierte una imagen TIFF a un archivo PDF y lo firma.
    ''' </summary>
    ''' <param name="rutaTiff">Cadena que representa la ruta del fichero Tiff.</param>
    ''' <param name="rutaPDF">Cadena que representa la ruta donde se va a generar el documento. Si se asigna en la ruta una carpeta que no existe se creará.</param>
    ''' <param name="rutCertificado">Cadena que representa la ruta o el número de serie del certificado digital que se va a firmar.</param>
    ''' <param name="password">Cadena que representa el password de acceso al certificador.</param>
    ''' <param name="firmaVisible">Boolean que representa si en el pdf firmado queremos una firma visible o no.</param>
    ''' <returns>Entero que codifica la ejecución.
    ''' 0: Ejecución correcta
    ''' 2: No se ha podido realizar la conversión de uno de los ficheros
    ''' 3: Fichero TIFF no encontrado
    ''' 5: Error al obtener información del certificado
    ''' 10: Fallo de validación
    ''' 500: Error interno.
    ''' </returns>
    ''' <history>
    ''' 14/01/2008: Corregido el error de no reservar memoria para el fichero intermedio segun especificaciones de Freeimage.
    ''' </history>
    <ComVisible(True)> _
    Public Function ConvertirYFirmarTiff(ByVal rutaTiff As String, ByRef rutaPDF As String, ByVal rutCertificado As String, ByVal password As String, ByVal FirmaVisible As Boolean) As Integer

        'Comprobamos si existe el fichero de imagen y le cambiamos la extensión por .pdf
        If Not validado Then
            m_UltimaExcepcion = Excepciones(10)
            Return 10
        End If

        If Not System.IO.File.Exists(rutaTiff) Then
            m_UltimaExcepcion = Excepciones(3)
            Return 3
        End If

        Dim toReturn As Integer = 0
        toReturn = ResolverRuta(rutaPDF)

        'Leemos el TIFF de entrada
        Dim imagenPaginasTiff As FIMULTIBITMAP
        Dim imagenPaginaTiff As FIBITMAP
        ' Configuracion de parametros del PDF
        Dim iDocument As Document
        Dim iPDFWriter As PdfWriter

        'Echamos un vistazo al ejemplo de la librería FreeImage.NET
        'http://www.codeproject.com/KB/cpp/FreeImageNET.aspx
        Try
            If System.IO.Path.GetExtension(rutaTiff).ToLower().Contains("tif") Then
                imagenPaginasTiff = FreeImage.OpenMultiBitmap(FreeImage.GetFIFFromFilename(rutaTiff), rutaTiff, False, True, True, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                'Como lo leemos en modo scan podemos tenerlo bloqueado al no hacer la llamada close cuando ¿salimos por enmedio de un bucle?
                If (Not imagenPaginasTiff.IsNull) AndAlso (FreeImage.GetPageCount(imagenPaginasTiff) > 0) Then
                    imagenPaginaTiff = FreeImage.LockPage(imagenPaginasTiff, 0)
                End If
            Else
                imagenPaginaTiff = FreeImage.LoadEx(rutaTiff)
            End If

            'creamos el array con el tamaño de memoria requerido, que es el tamaño de página según lo indicado en la especificación de FreeImage
            If Not imagenPaginaTiff.IsNull Then

                Dim rectaGenerarDocumento As iTextSharp.text.Rectangle
                Dim pdfStream As New MemoryStream

                Try
                    rectaGenerarDocumento = New iTextSharp.text.Rectangle(72 * FreeImage.GetWidth(imagenPaginaTiff) / FreeImage.GetResolutionX(imagenPaginaTiff), _
                                                                          72 * FreeImage.GetHeight(imagenPaginaTiff) / FreeImage.GetResolutionY(imagenPaginaTiff))

                    iDocument = New iTextSharp.text.Document(rectaGenerarDocumento)
                    iPDFWriter = PdfWriter.GetInstance(iDocument, pdfStream)

                    'Metadato
                    If Not String.IsNullOrEmpty(m_PalabrasClave) Then
                        iDocument.AddKeywords(m_PalabrasClave)
                    End If

                    iDocument.Open()

                    Dim imagenPdf As iTextSharp.text.Image

                    'compilamos la imagen de salida con tantas páginas como el tiff original
                    Dim numPaginasTiff As Integer
                    numPaginasTiff = 1
                    If Not imagenPaginasTiff.IsNull Then
                        numPaginasTiff = FreeImage.GetPageCount(imagenPaginasTiff)
                    End If

                    Dim cb As iTextSharp.text.pdf.PdfContentByte = iPDFWriter.DirectContent

                    For numpage As Integer = 0 To numPaginasTiff - 1
                        If numpage > 0 Then
                            'bloqueamos nueva página
                            imagenPaginaTiff = FreeImage.LockPage(imagenPaginasTiff, numpage)
                            If Not imagenPaginaTiff.IsNull Then
                                iDocument.SetPageSize(New iTextSharp.text.Rectangle(72 * FreeImage.GetWidth(imagenPaginaTiff) / FreeImage.GetResolutionX(imagenPaginaTiff), _
                                                                                      72 * FreeImage.GetHeight(imagenPaginaTiff) / FreeImage.GetResolutionY(imagenPaginaTiff)))
                                ' Una vez establecido el tamaño del documento creamos una nueva página
                                iDocument.NewPage()
                            Else
                                'no hacemos nada. Avanzamos a la siguiente página
                            End If
                        End If

                        If Not imagenPaginaTiff.IsNull Then
                            'Tenemos que salir y pasarlo a array de bytes para el modelo de asignación de Freeimage
                            Dim resolucion As Integer = FreeImage.GetResolutionX(imagenPaginaTiff)
                            Dim pdfMemory As UInt32 = FreeImage.OpenMemory(IntPtr.Zero, 0)

                            FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_PNG, imagenPaginaTiff, pdfMemory, FREE_IMAGE_SAVE_FLAGS.PNG_DEFAULT)
                            Dim mem_data As IntPtr = IntPtr.Zero
                            Dim mem_size As Integer = 0
                            Dim byteMem() As Byte

                            FreeImage.AcquireMemory(pdfMemory, mem_data, mem_size)
                            ReDim byteMem(mem_size)

                            Marshal.Copy(mem_data, byteMem, 0, mem_size)

                            FreeImage.CloseMemory(pdfMemory)

                            ' Se convierte en una imagen de iTextSharp.
                            imagenPdf = iTextSharp.text.Image.GetInstance(byteMem)
                            imagenPdf.ScalePercent(72 / resolucion * 100, 72 / FreeImage.GetResolutionY(imagenPaginaTiff) * 100)
                            imagenPdf.SetAbsolutePosition(0, 0)
                            cb.AddImage(imagenPdf, True)

                            If imagenPaginasTiff.IsNull Then
                                ' liberamos el documento
                                FreeImage.Unload(imagenPaginaTiff)
                            Else
                                FreeImage.UnlockPage(imagenPaginasTiff, imagenPaginaTiff, False)
                            End If

                        End If
                    Next

                    'CerramosSalvamos el multipage bitmap si habia uno
                    If Not imagenPaginasTiff.IsNull Then
                        FreeImage.CloseMultiBitmap(imagenPaginasTiff, FREE_IMAGE_SAVE_FLAGS.TIFF_DEFAULT)
                    Else

                    End If

                Catch ex As Exception
                    m_UltimaExcepcion = ex.Message
                    Return 500
                Finally
                    iDocument.Close()
                End Try

                'firmamos
                Dim CSV As String = String.Empty
                If (Me.ponerMetadatoCSV) OrElse (Me.MostrarTextoPersonalizadoFirmaVisible AndAlso Me.TextoPersonalizadoFirmaVisible.Contains("$CSV$")) Then
                    CSV = obtenerHashDocumentoByteArrayYCertificado(rutCertificado, password, pdfStream.ToArray)
                End If

                If Me.ponerMetadatoCSV Then
                    'si hay CSV lo ponemos como metadato
                    If Not String.IsNullOrEmpty(CSV) Then
                        oMetaDatos.EliminarMetaDato(C_TituloMetadatoCSV)
                        oMetaDatos.AnnadirMetaDato(C_TituloMetadatoCSV, CSV)
                    End If
                End If

                Dim reader As New PdfReader(pdfStream.ToArray)
                Dim FicheroEnDisco As New FileStream(rutaPDF, FileMode.Create, FileAccess.Write)
                Dim signStamper As PdfStamper =
                    PdfStamper.CreateSignature(reader, FicheroEnDisco, vbNullChar, Nothing, True)

                'Anadimos el fichero de metadatos
                If oMetaDatos.bYaInicializado Then
                    signStamper.MoreInfo = oMetaDatos.ObtenerInfo
                    signStamper.XmpMetadata = oMetaDatos.ObtenerStream
                End If

                'Comprobamos si el fichero pasado es físicamente un certificado digital, sino asumimos que es el número de serie.
                'En ese caso haremos la carga depende.
                Dim bEsfichero As Boolean
                bEsfichero = File.Exists(rutCertificado)

                Dim p12 As Pkcs12Store
                Dim sAlias As String
                If bEsfichero Then
                    Using fsCertificado As New FileStream(rutCertificado, FileMode.Open, FileAccess.Read)
                        p12 = New Pkcs12Store(fsCertificado, password.ToCharArray())
                    End Using
                Else
                    'Lo procesamos en el try
                End If

                Try
                    'Aparicencia de la firma, para el sello
                    Dim appearance As PdfSignatureAppearance = signStamper.SignatureAppearance

                    If bEsfichero Then

                        'Buscamos la clave
                        Dim it As IEnumerator = p12.Aliases.GetEnumerator()
                        Do While it.MoveNext()
                            sAlias = it.Current
                            If p12.IsKeyEntry(sAlias) Then Exit Do
                        Loop

                        'Y obtenemos la clave privada del certificado digital.
                        Dim pk As AsymmetricKeyParameter = p12.GetKey(sAlias).Key
                        'y la cadena de certificados
                        Dim chain As Org.BouncyCastle.Pkcs.X509CertificateEntry() = p12.GetCertificateChain(sAlias)
                        Dim certs(chain.Length - 1) As Org.BouncyCastle.X509.X509Certificate

                        For idx As Integer = 0 To chain.Length - 1
                            certs(idx) = chain(idx).Certificate
                        Next
                        appearance.SetCrypto(pk,
                                certs, Nothing,
                                PdfSignatureAppearance.WINCER_SIGNED)

                        appearance.Reason = m_RazondeFirma
                        appearance.Location = m_Localizacion

                        'Si tiene que llevar la firma visible.
                        If FirmaVisible Then
                            'Obtenemos el subject del certificado como título del sello.
                            Dim sellotitulo As String = PdfPKCS7.GetSubjectFields(certs(0)).GetField("CN")
                            realizarRectanguloFirmaVisible(appearance, sellotitulo, CSV)
                        End If

                        If Me.usarServicioSelladoTiempo Then
                            Dim certificadoDigitalP12 As New Org.BouncyCastle.Pkcs.Pkcs12Store
                            Dim aliasFirma As String = certs(0).SubjectDN.ToString
                            Dim entradaCertificado As New Org.BouncyCastle.Pkcs.X509CertificateEntry(certs(0))
                            certificadoDigitalP12.SetCertificateEntry(aliasFirma, entradaCertificado)
                            certificadoDigitalP12.SetKeyEntry(aliasFirma, New Org.BouncyCastle.Pkcs.AsymmetricKeyEntry(pk), _
                                    New Org.BouncyCastle.Pkcs.X509CertificateEntry() {entradaCertificado})

                            Dim generadorAleatorio As New Org.BouncyCastle.Security.SecureRandom
                            Dim flujoCertificado As New System.IO.MemoryStream
                            certificadoDigitalP12.Save(flujoCertificado, password.ToCharArray(), generadorAleatorio)

                            Dim objCertificadoDigitalP12 As New X509Certificate2(flujoCertificado.ToArray(), password, X509KeyStorageFlags.Exportable)

                            TSASign.SignHashed(objCertificadoDigitalP12, certs, appearance, WebSelladoTiempo, UsuarioSelladoTiempo, PasswordSelladoTiempo)
                        End If
                    Else
                        Dim certStore As X509Store
                        Dim objCertificadoDigital As X509Certificate2
                        Try
                            certStore = New X509Store
                            certStore.Open(OpenFlags.ReadOnly)
                            Dim byReadSerialNumber As X509Certificate2Collection = certStore.Certificates.Find(X509FindType.FindBySerialNumber, rutCertificado, False)
                            If byReadSerialNumber.Count > 0 Then
                                objCertificadoDigital = byReadSerialNumber.Item(0)
                            End If

                        Catch ex As Exception
                            m_UltimaExcepcion = ex.Message
                            toReturn = 500
                            Return toReturn
                        Finally
                            certStore.Close()
                        End Try

                        Dim objectConstructor As Org.BouncyCastle.X509.X509CertificateParser = New Org.BouncyCastle.X509.X509CertificateParser
                        Dim certArrayBouncy() As Org.BouncyCastle.X509.X509Certificate = {objectConstructor.ReadCertificate(objCertificadoDigital.RawData)}

                        appearance.SetCrypto(Nothing, certArrayBouncy, Nothing, PdfSignatureAppearance.WINCER_SIGNED)

                        appearance.Reason = m_RazondeFirma
                        appearance.Location = m_Localizacion

                        'Si tiene que llevar la firma visible.
                        If FirmaVisible Then
                            'Obtenemos el subject del certificado como título del sello.
                            Dim sellotitulo As String = PdfPKCS7.GetSubjectFields(certArrayBouncy(0)).GetField("CN")
                            realizarRectanguloFirmaVisible(appearance, sellotitulo, CSV)
                        End If

                        If Me.usarServicioSelladoTiempo = False Then
                            Dim dic As PdfSignature = New PdfSignature(PdfName.ADOBE_PPKMS,
                                            PdfName.ADBE_PKCS7_SHA1)

                            dic.Date = New PdfDate(appearance.SignDate) ' time-stamp will over-rule this
                            dic.Name = PdfPKCS7.GetSubjectFields(certArrayBouncy(0)).GetField("CN")

                            If appearance.Reason <> Nothing Then
                                dic.Reason = appearance.Reason
                            End If
                            If appearance.Location <> Nothing Then
                                dic.Location = appearance.Location
                            End If

                            appearance.CryptoDictionary = dic
                            Dim estimatedSize As Integer = 4000
                            Dim exc As Hashtable = New Hashtable

                            exc.Item(PdfName.CONTENTS) = estimatedSize * 2 + 2
                            appearance.PreClose(exc)

                            Dim sha1 As System.Security.Cryptography.HashAlgorithm = New System.Security.Cryptography.SHA1CryptoServiceProvider()

                            Dim s As Stream = appearance.RangeStream
                            Dim read As Integer = 0
                            Dim data(8191) As Byte
                            read = s.Read(data, 0, 8192)

                            Do While read > 0
                                sha1.TransformBlock(data, 0, read, data, 0)
                                read = s.Read(data, 0, 8192)
                            Loop
                            ' Transform the final block. This does nothing since the message is fully
                            ' hashed, but it is a required step.
                            sha1.TransformFinalBlock(data, 0, 0)

                            Dim pk As Byte() = SignMsg(sha1.Hash, objCertificadoDigital, False)

                            Dim paddedSig(estimatedSize - 1) As Byte
                            Dim dic2 As PdfDictionary = New PdfDictionary()
                            Array.Copy(pk, 0, paddedSig, 0, pk.Length)
                            dic2.Put(PdfName.CONTENTS, New PdfString(paddedSig).SetHexWriting(True))

                            appearance.Close(dic2)
                        Else
                            TSASign.SignHashed(objCertificadoDigital, certArrayBouncy, appearance, WebSelladoTiempo, UsuarioSelladoTiempo, PasswordSelladoTiempo)

                        End If

                    End If

                Catch exWeb As System.Net.WebException
                    toReturn = 11
                Catch ex As Exception
                    toReturn = 5
                Finally
                    If bEsfichero AndAlso Me.usarServicioSelladoTiempo = False Then
                        'Nota: Si no es el return siguiente nos da error al cerrar el fichero.
                        signStamper.Close()
                    End If
                    Dim lTamanyoFichero As Long = -100

                    Try
                        lTamanyoFichero = FicheroEnDisco.Length
                        FicheroEnDisco.Close()

                        If lTamanyoFichero = 0 Then
                            System.IO.File.Delete(rutaPDF)
                        End If
                    Catch ex2 As Exception
                        'Todo mal.
                    End Try

                End Try
            Else
                toReturn = 3
            End If

        Catch ex As Exception
            m_UltimaExcepcion = ex.Message
            toReturn = 500
        End Try

        If toReturn <> 500 Then
            m_UltimaExcepcion = Excepciones(toReturn)
        End If

        Return toReturn

    End Function


#End Region

End Class
