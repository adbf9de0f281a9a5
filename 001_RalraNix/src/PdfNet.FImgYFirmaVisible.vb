Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.xml.xmp
Imports System.IO
Imports System.Drawing.Drawing2D
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509
Imports FreeImageAPI
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography

Partial Public Class PdfNet


    ''' <summary>
    ''' Convertir un Freeimage en Pdf y lo firma
    ''' </summary>
    ''' <param name="FImg">la imagen FreeImage, ya cargada.</param>
    ''' <param name="rutaPDF">Ruta al sitio donde quiere que queden los Pdfs</param>
    ''' <param name="rutCertificado">Ruta al archivo con certificado de firma</param>
    ''' <param name="password">Contraseña de acceso al certificado de firma</param>
    ''' <param name="FirmaVisible">Si la firma ha de ser visible o no</param>
    ''' <returns>0 Si no hay excepción. En caso que durante la ejecución de la transformación ocurra algún error, el código de retorno será diferente de cero</returns>
    ''' <remarks>Durante la ejecución, esta función requiere acceso a los permisos de Crypto-API en servicio</remarks>
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Function ConvertifYFirmarFImg(ByVal FImg As FIBITMAP, _
                                         ByRef rutaPDF As String, _
                                         ByVal rutCertificado As String, _
                                         ByVal password As String, _
                                         ByVal FirmaVisible As Boolean) As Integer
        ' Holds the result code. It is 10 when validado is false, and otherwise the numError
        ' reached at the end; the early Return 4 skips it.
        Dim Devolucion As Integer

        Dim documentoFreeImagen As Document

        Dim almacenPKCS12 As Pkcs12Store
        Dim aliasCertificadoFirmaPKCS12 As String
        Dim certificadoFirmaPKCS12Windows As System.Security.Cryptography.X509Certificates.X509Certificate2

        Dim almacenWindowsCert As System.Security.Cryptography.X509Certificates.X509Store
        Dim metadataHash As String

        If Not validado Then
            ' Rejected calls set both the message and the code from entry 10 of Excepciones, so
            ' callers can read m_UltimaExcepcion to find the reason.
            m_UltimaExcepcion = Excepciones(10)
            Devolucion = 10
        ElseIf Not System.IO.File.Exists(rutCertificado) Then
            m_UltimaExcepcion = Excepciones(4)
            Return 4
        Else

            'Calculamos el HASH de documento y certificado
            metadataHash = String.Empty
            ' The hash is worked out only when it will be used, either as the CSV metadata entry
            ' or through the $CSV$ placeholder in the custom visible text. Otherwise metadataHash
            ' stays empty and no CSV text is drawn.
            If ponerMetadatoCSV OrElse
                (MostrarTextoPersonalizadoFirmaVisible AndAlso TextoPersonalizadoFirmaVisible.Contains("$CSV$")) Then
                metadataHash = obtenerHashDocumentoYCertificado(rutCertificado, _
                                                                password, _
                                                                rutaPDF)
            End If

            ' An empty hash leaves the metadata alone, so a failed hash never wipes an existing
            ' CSV entry.
            If ponerMetadatoCSV AndAlso
                    Not String.IsNullOrEmpty(metadataHash) Then
                'Insertamos el hash en los metadatos con el título asignado para el valor CSV
                oMetaDatos.EliminarMetaDato(C_TituloMetadatoCSV)
                oMetaDatos.AnnadirMetaDato(C_TituloMetadatoCSV, metadataHash)
            End If

            ' numError is first set from ResolverRuta. Later steps overwrite it only on failure,
            ' so a non-zero ResolverRuta result is what the caller gets back even when the PDF is
            ' written.
            Dim numError As Integer = 0
            ' Declared outside the Try so the outer Catch can close and delete a half-written
            ' output file.
            Dim outputStream As IO.FileStream = Nothing

            'Path exists?
            numError = ResolverRuta(rutaPDF)
            Try
                ' A null bitmap skips all PDF work and ends with code 3.
                If Not FImg.IsNull Then
                    Dim paginaImagen As Rectangle

                    ' The image PDF is built in memory first. It is then read back as a finished
                    ' document and stamped with the signature into the real output file.
                    Dim finalStream As New MemoryStream

                    Dim writer As PdfWriter
                    Dim reader As PdfReader
                    Dim firmador As PdfStamper

                    Try
                        'Creando el documento PDF
                        'Ajustamos el tamaño de la imagen... Esto porque por defecto iText pone todas las imágenes a 72dpi
                        paginaImagen = New Rectangle(72 * FreeImageAPI.FreeImage.GetWidth(FImg) / FreeImageAPI.FreeImage.GetResolutionX(FImg), _
                                                     72 * FreeImageAPI.FreeImage.GetHeight(FImg) / FreeImageAPI.FreeImage.GetResolutionY(FImg))
                        documentoFreeImagen = New Document(paginaImagen)
                        ' The writer is bound to finalStream before Open, so everything added to
                        ' the document ends up in that MemoryStream.
                        writer = PdfWriter.GetInstance(documentoFreeImagen, finalStream)

                        'Añadimos palabras clave
                        If Not String.IsNullOrEmpty(m_PalabrasClave) Then
                            documentoFreeImagen.AddKeywords(m_PalabrasClave)
                        End If

                        documentoFreeImagen.Open()

                        Dim cb As PdfContentByte = writer.DirectContent

                        'Image handling
                        If Not FImg.IsNull Then
                            'Obtenemos la resolución del documento origen
                            Dim resolucion As Integer
                            ' The horizontal dpi is kept in an Integer for the scale factor below.
                            ' The vertical scale reads GetResolutionY directly.
                            resolucion = FreeImageAPI.FreeImage.GetResolutionX(FImg)

                            Dim img As iTextSharp.text.Image

                            Dim ms As UInteger
                            ' Passing IntPtr.Zero and 0 asks FreeImage for a growable memory
                            ' stream. The bitmap is encoded into it as PNG, so iText receives a
                            ' lossless, self-describing image.
                            ms = FreeImageAPI.FreeImage.OpenMemory(IntPtr.Zero, 0)
                            FreeImageAPI.FreeImage.SaveToMemory(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_PNG, FImg, ms, FreeImageAPI.FREE_IMAGE_SAVE_FLAGS.DEFAULT)

                            Dim data As IntPtr = Nothing
                            Dim sizeInBytes As Integer = Nothing
                            ' AcquireMemory exposes FreeImage's own buffer. The bytes must be
                            ' copied out with Marshal.Copy before CloseMemory releases that
                            ' buffer.
                            FreeImageAPI.FreeImage.AcquireMemory(ms, data, sizeInBytes)
                            Dim stream(sizeInBytes) As Byte
                            System.Runtime.InteropServices.Marshal.Copy(data, stream, 0, sizeInBytes)

                            'Cerramos la memoria de FreeImage
                            FreeImageAPI.FreeImage.CloseMemory(ms)

                            ' The scale undoes iText's pixel-to-point sizing. At 300 dpi, 72 / 300
                            ' * 100 = 24 percent, so 2480 pixels become 595.2 points and the image
                            ' fills the page computed above.
                            img = iTextSharp.text.Image.GetInstance(stream)
                            img.ScalePercent(72.0F / resolucion * 100, 72.0F / FreeImageAPI.FreeImage.GetResolutionY(FImg) * 100)
                            img.SetAbsolutePosition(0, 0)

                            ' The image is placed at the origin and drawn as inline content on the
                            ' direct layer. It covers the whole page because its scaled size
                            ' equals the page size.
                            cb.AddImage(img, True)
                        End If
                    Catch ex As Exception
                        m_UltimaExcepcion = ex.Message
                        ' Returning here still runs the Finally, so the document is closed even
                        ' after a failure. The output file has not been created yet at this point.
                        Return 500
                    Finally
                        ' Close flushes the last page and the trailer into finalStream. ToArray
                        ' below needs the finished PDF, so this must come before the reader is
                        ' built.
                        documentoFreeImagen.Close()
                    End Try

                    ' The output file at rutaPDF is created with FileMode.Create, which replaces
                    ' any existing file of that name.
                    reader = New PdfReader(finalStream.ToArray())
                    outputStream = New FileStream(rutaPDF, FileMode.Create, FileAccess.Write)
                    ' Append mode is True, so the signature is written as an incremental update
                    ' after the image PDF's bytes. The NullChar version argument keeps the PDF
                    ' version of the input.
                    firmador = PdfStamper.CreateSignature(reader, outputStream, vbNullChar, Nothing, True)


                    'Añadimos los metadatos
                    If oMetaDatos.bYaInicializado Then
                        ' Metadata is applied only when oMetaDatos has been initialised, including
                        ' any CSV entry added above.
                        firmador.MoreInfo = oMetaDatos.ObtenerInfo()
                        firmador.XmpMetadata = oMetaDatos.ObtenerStream()
                    End If

                    ' certFisico chooses the path. With a file, a PKCS#12 store gives iText the
                    ' private key. Otherwise rutCertificado is used as a serial number to find a
                    ' certificate in the Windows store.
                    Dim certFisico As Boolean = System.IO.File.Exists(rutCertificado)

                    If certFisico Then
                        Using fsCertificado As New System.IO.FileStream(rutCertificado, IO.FileMode.Open, IO.FileAccess.Read)
                            ' The PKCS#12 store is read fully while the Using block holds the file
                            ' open. The stream is closed right after loading.
                            almacenPKCS12 = New Pkcs12Store(fsCertificado, password.ToCharArray())
                        End Using
                    End If

                    Try
                        Dim registro As PdfSignatureAppearance = firmador.SignatureAppearance

                        If certFisico Then
                            ' The first alias with a private key is used. If no alias is a key
                            ' entry, the loop leaves the last alias seen, and GetKey on it
                            ' follows.
                            For Each aliasEnAlmacen As String In almacenPKCS12.Aliases
                                aliasCertificadoFirmaPKCS12 = aliasEnAlmacen
                                If almacenPKCS12.IsKeyEntry(aliasCertificadoFirmaPKCS12) Then
                                    Exit For
                                End If
                            Next

                            ' Obtenemos una clave privada de un archivo PKCS#12 o PFX
                            Dim clavePrivada As Org.BouncyCastle.Crypto.AsymmetricKeyParameter = almacenPKCS12.GetKey(aliasCertificadoFirmaPKCS12).Key
                            Dim materialCertificado As X509CertificateEntry() = almacenPKCS12.GetCertificateChain(aliasCertificadoFirmaPKCS12)
                            ' VB array bounds are inclusive. A chain of 3 gives largoCadena = 2
                            ' and an array with indices 0 to 2, one slot per chain entry.
                            Dim largoCadena As Integer = materialCertificado.Length - 1
                            Dim cadenaX509 As Org.BouncyCastle.X509.X509Certificate() = New Org.BouncyCastle.X509.X509Certificate(largoCadena) {}

                            For cont As Integer = 0 To materialCertificado.Length - 1
                                cadenaX509(cont) = materialCertificado(cont).Certificate
                            Next

                            ' Here iText gets the private key itself, so it computes the signature
                            ' when the stamper is closed. That is why firmador.Close runs in the
                            ' Finally for this path.
                            registro.SetCrypto(clavePrivada, cadenaX509, Nothing, PdfSignatureAppearance.WINCER_SIGNED)
                            registro.Reason = m_RazondeFirma
                            registro.Location = m_Localizacion

                            If FirmaVisible Then
                                Dim friendlyName As String
                                ' The CN of the first chain entry, the signer's certificate, is
                                ' the name shown in the visible signature box.
                                friendlyName = PdfPKCS7.GetSubjectFields(cadenaX509(0)).GetField("CN")

                                realizarRectanguloFirmaVisible(registro, _
                                                               friendlyName, _
                                                               metadataHash)
                            End If

                            'SI SE USA EL SERVICIO SELLADO TIEMPO
                            If usarServicioSelladoTiempo Then
                                ' Firmamos con el PKCS12
                                Dim kspfx As New Pkcs12Store()
                                Dim aliaspfx As String = cadenaX509(0).SubjectDN.ToString()
                                Dim datospfx As New X509CertificateEntry(cadenaX509(0))
                                kspfx.SetCertificateEntry(aliaspfx, datospfx)
                                kspfx.SetKeyEntry(aliaspfx, New AsymmetricKeyEntry(clavePrivada), New X509CertificateEntry() {datospfx})

                                Dim random As New SecureRandom
                                Dim stPfx As New MemoryStream
                                ' The temporary PKCS#12 is saved with the caller's password, so
                                ' the same password can open it again in the X509Certificate2
                                ' constructor below.
                                kspfx.Save(stPfx, password.ToCharArray, random)

                                ' Exportable lets the loaded private key be exported again after
                                ' import. Only the signer certificate and its key are in this
                                ' store.
                                Dim certificadoFirmaPKCS12NETFramework As New System.Security.Cryptography.X509Certificates.X509Certificate2(stPfx.ToArray(), _
                                                                                                                                             password, _
                                                                                                                                             System.Security.Cryptography.X509Certificates.X509KeyStorageFlags.Exportable)


                                TSASign.SignHashed(certificadoFirmaPKCS12NETFramework, _
                                                   cadenaX509, _
                                                   registro, WebSelladoTiempo, _
                                                   UsuarioSelladoTiempo, PasswordSelladoTiempo)
                            End If
                        Else
                            Dim certParser As X509CertificateParser
                            Dim cadenaX509 As Org.BouncyCastle.X509.X509Certificate()

                            Try
                                'Obtenemos el certificado del almacén de Windows
                                almacenWindowsCert = New System.Security.Cryptography.X509Certificates.X509Store()
                                almacenWindowsCert.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)

                                Dim certificadosEncontrados As System.Security.Cryptography.X509Certificates.X509Certificate2Collection
                                ' validOnly is False, so expired or untrusted certificates with a
                                ' matching serial number are returned too. The first match is
                                ' used.
                                certificadosEncontrados = almacenWindowsCert.Certificates.Find( _
                                    System.Security.Cryptography.X509Certificates.X509FindType.FindBySerialNumber, _
                                    rutCertificado, _
                                    False)

                                ' With no match, certificadoFirmaPKCS12Windows stays Nothing.
                                ' Reading RawData below then throws, and the Catch near the end
                                ' turns that into code 5.
                                If certificadosEncontrados.Count > 0 Then
                                    certificadoFirmaPKCS12Windows = certificadosEncontrados.Item(0)
                                End If

                            Catch ex As Exception
                                m_UltimaExcepcion = ex.Message
                                numError = 500
                                Return numError

                            Finally
                                ' Close runs on both the normal path and the Return 500 path.
                                almacenWindowsCert.Close()
                            End Try

                            certParser = New X509CertificateParser()

                            'Importamos el certificado de Windows al módulo de firma
                            ReDim cadenaX509(0)
                            ' The .NET certificate's DER bytes are parsed into a BouncyCastle
                            ' certificate, because iText's SetCrypto takes that type. The chain
                            ' has just this one entry.
                            cadenaX509(0) = certParser.ReadCertificate(certificadoFirmaPKCS12Windows.RawData)

                            ' No private key is given. The signature bytes come from SignMsg with
                            ' the Windows certificate, and iText only builds the signature
                            ' dictionary around them.
                            registro.SetCrypto(Nothing, cadenaX509, Nothing, PdfSignatureAppearance.WINCER_SIGNED)
                            registro.Reason = m_RazondeFirma
                            registro.Location = m_Localizacion

                            If FirmaVisible Then
                                Dim friendlyName As String
                                friendlyName = PdfPKCS7.GetSubjectFields(cadenaX509(0)).GetField("CN")

                                realizarRectanguloFirmaVisible(registro, _
                                                               friendlyName, _
                                                               metadataHash)
                            End If


                            'FRAGMENTO A CAMBIO PARA USAR TSA
                            If Not usarServicioSelladoTiempo Then
                                Dim signature As New PdfSignature(PdfName.ADOBE_PPKMS, PdfName.ADBE_PKCS7_SHA1)
                                signature.Date = New PdfDate(registro.SignDate)
                                signature.Name = PdfPKCS7.GetSubjectFields(cadenaX509(0)).GetField("CN")
                                ' In VB, comparing a String with Nothing treats Nothing as an
                                ' empty string. So an empty reason or location is skipped, as well
                                ' as a missing one.
                                If registro.Reason <> Nothing Then signature.Reason = registro.Reason
                                If registro.Location <> Nothing Then signature.Location = registro.Location
                                registro.CryptoDictionary = signature

                                Dim estimatedSize As Integer = 4000
                                Dim exclusions As New Hashtable
                                ' Reserves the Contents gap as hex text: 4000 bytes need 8000 hex
                                ' digits, plus 2 for the angle brackets, so 8002. estimatedSize
                                ' also sizes paddedSig below, and the two must match.
                                exclusions(PdfName.CONTENTS) = estimatedSize * 2 + 2
                                registro.PreClose(exclusions)

                                ' the document digest, but we read only the bytes covered by the
                                ' signature dictionary because the rest of the file must not change
                                Dim messageDigest As System.Security.Cryptography.HashAlgorithm
                                messageDigest = New System.Security.Cryptography.SHA1CryptoServiceProvider()
                                ' The range stream is the whole output except the reserved gap. It
                                ' is only available between PreClose and Close, and the SHA-1 must
                                ' cover all of it.
                                Dim data As Stream = registro.RangeStream
                                Dim num As Integer = 0
                                Dim buf As Byte() = New Byte(8191) {}
                                num = data.Read(buf, 0, 8192)
                                While (num > 0)
                                    messageDigest.TransformBlock(buf, 0, num, buf, 0)
                                    num = data.Read(buf, 0, 8192)
                                End While
                                ' An empty final block completes the SHA-1 after the loop has fed
                                ' every chunk.
                                messageDigest.TransformFinalBlock(buf, 0, 0)

                                'Firmamos el hash del documento .NET Framework
                                Dim signedhash As Byte()
                                signedhash = SignMsg(messageDigest.Hash, certificadoFirmaPKCS12Windows, False)

                                ' The signature is zero-padded to exactly 4000 bytes, so its hex
                                ' form fills the 8002-character gap. A signature longer than 4000
                                ' bytes makes Array.Copy throw, and the Catch turns that into code
                                ' 5.
                                Dim paddedSig As Byte() = New Byte(estimatedSize - 1) {}
                                Dim dic2 As New PdfDictionary()
                                Array.Copy(signedhash, 0, paddedSig, 0, signedhash.Length)
                                dic2.Put(PdfName.CONTENTS, New PdfString(paddedSig).SetHexWriting(True))
                                ' Close writes the padded signature into the gap and finishes
                                ' outputStream's content. For this path the Finally does not call
                                ' firmador.Close.
                                registro.Close(dic2)

                                'Fin de FRAGMENTO A CAMBIO PARA USAR TSA
                            Else
                                ' With a timestamp service, the Windows certificate and the
                                ' one-entry chain go to TSASign.SignHashed together with the open
                                ' appearance.
                                TSASign.SignHashed(certificadoFirmaPKCS12Windows, _
                                                   cadenaX509, _
                                                   registro, WebSelladoTiempo, _
                                                   UsuarioSelladoTiempo, PasswordSelladoTiempo)
                            End If
                        End If

                    Catch ex As System.Net.WebException
                        ' A network failure, for example from the timestamp service, is reported
                        ' as 11. Any other signing failure becomes 5, and the message then comes
                        ' from Excepciones.
                        numError = 11
                    Catch ex As Exception
                        numError = 5
                    Finally
                        ' Only the PKCS#12 path without a timestamp still needs the stamper closed
                        ' here. The other paths either called registro.Close already or handed
                        ' registro to TSASign.SignHashed.
                        If certFisico AndAlso Not usarServicioSelladoTiempo Then
                            firmador.Close()
                        End If

                        ' -100 marks "length not read". If reading Length throws, the file is
                        ' neither measured nor deleted, and the empty Catch hides the error.
                        Dim tamanioSalida As Long = -100
                        Try
                            tamanioSalida = outputStream.Length
                            outputStream.Close()

                            ' A zero-length output means nothing was written, so the empty file is
                            ' removed rather than left as an invalid PDF.
                            If tamanioSalida = 0 Then
                                System.IO.File.Delete(rutaPDF)
                            End If
                        Catch ex As Exception

                        End Try
                    End Try

                Else
                    numError = 3
                End If
            Catch ex As Exception
                ' The message is kept as is because numError 500 skips the Excepciones lookup
                ' below.
                m_UltimaExcepcion = ex.Message
                numError = 500
                ' Una salida abierta antes del fallo se cierra y no queda a medias.
                If outputStream IsNot Nothing Then
                    outputStream.Close()
                    System.IO.File.Delete(rutaPDF)
                End If
            End Try

            ' Every code except 500 takes its message from Excepciones, including 0 on success. So
            ' m_UltimaExcepcion always reflects the last call.
            If numError <> 500 Then m_UltimaExcepcion = Excepciones(numError)
            Devolucion = numError
        End If

        Return Devolucion
    End Function

    ''' <summary>
    ''' Firma un PDF
    ''' </summary>
    ''' <param name="rutaPDF">Ruta al archivo a firmar</param>
    ''' <param name="rutaCertificado">Ruta al certificado de firma. Utilizado para leer de repositorio
    ''' windows o descargando el certificado de la ruta provista</param>
    ''' <param name="Password">Contraseña de acceso al certificado de firma</param>
    ''' <returns>0 Si no hay excepción. En caso que durante la ejecución de la transformación ocurra algún error, el código de retorno será diferente de cero</returns>
    ''' <remarks>Durante la ejecución, esta función requiere acceso a los permisos de Crypto-API en servicio ó ACCESO COMPLETO para el certificado PFX</remarks>
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Function firmarPDF(ByVal rutaPDF As String, ByVal rutaCertificado As String, ByVal Password As String) As Integer
        ' Delegates to the four-argument overload, passing False as the last argument.
        Return firmarPDF(rutaPDF, rutaCertificado, Password, False)
    End Function

    ''' <summary>
    ''' Builds the visible-signature box for a rotated page by swapping the configured inch
    ''' coordinates, then converting them to points. For 90 degrees with X from 1 to 3 and Y from 2
    ''' to 2.5, it passes 2.5, 1, 2 and 3 inches in constructor order.
    ''' </summary>
    Private Function obtenerRectanguloRotado(ByVal angulo As EnumAnguloRotacion) As Rectangle
        Dim Izquierda As Single
        Dim Arriba As Single
        Dim Derecha As Single
        Dim Abajo As Single

        Select Case angulo
            Case EnumAnguloRotacion.Grados90
                Izquierda = YSuperiorDerechaRectanguloFirmaVisibleEnPulgadas
                Arriba = XInferiorIzquierdaRectanguloFirmaVisibleEnPulgadas
                Derecha = YInferiorIzquierdaRectanguloFirmaVisibleEnPulgadas
                Abajo = XSuperiorDerechaRectanguloFirmaVisibleEnPulgadas
            Case EnumAnguloRotacion.Grados180
                Izquierda = XSuperiorDerechaRectanguloFirmaVisibleEnPulgadas
                Arriba = YSuperiorDerechaRectanguloFirmaVisibleEnPulgadas
                Derecha = XInferiorIzquierdaRectanguloFirmaVisibleEnPulgadas
                Abajo = YInferiorIzquierdaRectanguloFirmaVisibleEnPulgadas
            Case EnumAnguloRotacion.Grados270
                Izquierda = YInferiorIzquierdaRectanguloFirmaVisibleEnPulgadas
                Arriba = XSuperiorDerechaRectanguloFirmaVisibleEnPulgadas
                Derecha = YSuperiorDerechaRectanguloFirmaVisibleEnPulgadas
                Abajo = XInferiorIzquierdaRectanguloFirmaVisibleEnPulgadas
            ' Grados0 and any unlisted angle fall here and keep the configured corners unchanged.
            Case Else
                Izquierda = XInferiorIzquierdaRectanguloFirmaVisibleEnPulgadas
                Arriba = YInferiorIzquierdaRectanguloFirmaVisibleEnPulgadas
                Derecha = XSuperiorDerechaRectanguloFirmaVisibleEnPulgadas
                Abajo = YSuperiorDerechaRectanguloFirmaVisibleEnPulgadas
        End Select

        Dim nuevoRectangulo As New Rectangle(PulgadasAPuntosDeItextSharp(Izquierda), _
                                             PulgadasAPuntosDeItextSharp(Arriba), _
                                             PulgadasAPuntosDeItextSharp(Derecha), _
                                             PulgadasAPuntosDeItextSharp(Abajo))

        Return nuevoRectangulo
    End Function

    ''' <summary>
    ''' Sets the text column inside signature layer 2, whose coordinates start at the box's
    ''' lower-left corner, hence the 0, 0 origin. textsize is used as the leading, and any angle not
    ''' listed leaves ct2 unset.
    ''' </summary>
    Private Sub prepararColumnText(ByRef ct2 As ColumnText, _
                                   ByVal rectangulo As Rectangle, _
                                   ByVal angulo As EnumAnguloRotacion, _
                                   ByVal fuente As iTextSharp.text.Font, _
                                   ByVal texto As String, _
                                   ByVal textsize As Single)
        Select Case angulo
            Case EnumAnguloRotacion.Grados0
                ct2.SetSimpleColumn(New Phrase(texto, fuente), _
                                    0, _
                                    0, _
                                    rectangulo.Width, _
                                    rectangulo.Height, _
                                    textsize, _
                                    Element.ALIGN_LEFT)
            ' At 90 and 270 degrees the layer is rotated, so the column takes height as width and
            ' width as height. The text then runs along the turned box.
            Case EnumAnguloRotacion.Grados90
                ct2.SetSimpleColumn(New Phrase(texto, fuente), _
                                    0, _
                                    0, _
                                    rectangulo.Height, _
                                    rectangulo.Width, _
                                    textsize, _
                                    Element.ALIGN_LEFT)
            Case EnumAnguloRotacion.Grados180
                ct2.SetSimpleColumn(New Phrase(texto, fuente), _
                                    0, _
                                    0, _
                                    rectangulo.Width, _
                                    rectangulo.Height, _
                                    textsize, _
                                    Element.ALIGN_LEFT)
            Case EnumAnguloRotacion.Grados270
                ct2.SetSimpleColumn(New Phrase(texto, fuente), _
                                    0, _
                                    0, _
                                    rectangulo.Height, _
                                    rectangulo.Width, _
                                    textsize, _
                                    Element.ALIGN_LEFT)
        End Select
    End Sub

    ''' <summary>
    ''' Places the visible signature on one page, optionally rotated. When
    ''' IncluirInformacionFirmaTodasPaginas is set, it also stamps a flat copy of the text on every
    ''' other page.
    ''' </summary>
    Private Sub realizarRectanguloFirmaVisible(ByRef sap As PdfSignatureAppearance, _
                                               ByVal friendlyName As String, _
                                               ByVal CSV As String)
        'Comprobamos primeramente si NumeroPaginaFirmaVisible está demasiado alejado
        Dim numeroMaximoPaginasPDF As Integer
        numeroMaximoPaginasPDF = sap.Stamper.Reader.NumberOfPages

        'Hay que corregir el NumeroPaginaFirmaVisible con valor 0
        '(valor por defecto), o si dicho valor supera
        'el número de páginas del documento; la propiedad queda como estaba para el siguiente
        Dim paginaFirma As Integer = NumeroPaginaFirmaVisible
        ' A page number of 0, or one past the end, falls back to the last page. For example, 9 on
        ' a 5-page document becomes 5. Only the local copy changes, and NumeroPaginaFirmaVisible
        ' keeps its value.
        If paginaFirma = 0 OrElse
            paginaFirma > numeroMaximoPaginasPDF Then
            paginaFirma = numeroMaximoPaginasPDF
        End If


        Dim texto As String = prepararTextoFirmaVisible(sap, _
                                                        friendlyName, _
                                                        CSV)

        ' The configured corners are in inches and are converted to iText points. This rectangle
        ' sizes the text and is reused for the copies on other pages.
        Dim rectanguloOriginal As Rectangle = New Rectangle(PulgadasAPuntosDeItextSharp(XInferiorIzquierdaRectanguloFirmaVisibleEnPulgadas), _
                                                            PulgadasAPuntosDeItextSharp(YInferiorIzquierdaRectanguloFirmaVisibleEnPulgadas), _
                                                            PulgadasAPuntosDeItextSharp(XSuperiorDerechaRectanguloFirmaVisibleEnPulgadas), _
                                                            PulgadasAPuntosDeItextSharp(YSuperiorDerechaRectanguloFirmaVisibleEnPulgadas))

        Dim cb2 As PdfTemplate
        Dim myMatrix As New System.Drawing.Drawing2D.Matrix()

        'Rutas para la fuente Arial
        Dim carpetaFuentes As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.System)
        ' The system folder's parent holds Fonts, so this resolves to the Windows Fonts folder.
        ' Arial is embedded with the CP1252 encoding, so the signature text is drawn from the font
        ' file at this path.
        Dim rutaFuente As String = System.IO.Path.Combine(carpetaFuentes, _
                                                          "..\Fonts\arial.ttf")

        Dim fuente As iTextSharp.text.pdf.BaseFont = _
            iTextSharp.text.pdf.BaseFont.CreateFont(rutaFuente, BaseFont.CP1252, BaseFont.EMBEDDED)

        ' FitText finds a font size, at most 20, at which texto fits inside the original
        ' rectangle. That size is used for the rotated layer and for every per-page copy.
        Dim tam As Single = iTextSharp.text.pdf.PdfSignatureAppearance.FitText( _
            New iTextSharp.text.Font(fuente), texto, rectanguloOriginal, 20, Element.ALIGN_CENTER)

        Dim fuente2 As New iTextSharp.text.Font(fuente, tam)

        If Not RotarRectanguloFirmaVisible Then
            sap.SetVisibleSignature(rectanguloOriginal, paginaFirma, Nothing)
        Else
            'Realizamos la rotación de la firma visible
            Dim nuevoRectangulo As Rectangle = obtenerRectanguloRotado(AnguloRotacionRectanguloFirmaVisible)
            sap.SetVisibleSignature(nuevoRectangulo, paginaFirma, Nothing)
            cb2 = sap.GetLayer(2)

            ' Matrix.Rotate takes degrees, so the enum value is used directly as the angle. Layer
            ' 2 is transformed before any text is written, so the text is drawn already rotated.
            If AnguloRotacionRectanguloFirmaVisible <> EnumAnguloRotacion.Grados0 Then
                'Rotamos la cb2 que contiene la capa del texto al ángulo designado
                myMatrix.Rotate(AnguloRotacionRectanguloFirmaVisible, MatrixOrder.Append)
                cb2.Transform(myMatrix)
            End If

            ' Bidirectional reordering is switched off, so the text keeps its left-to-right order.
            Dim ct2 As New ColumnText(cb2)
            ct2.RunDirection = PdfWriter.RUN_DIRECTION_NO_BIDI
            prepararColumnText(ct2, nuevoRectangulo, AnguloRotacionRectanguloFirmaVisible, fuente2, texto, tam)

            ct2.Go()
        End If


        If IncluirInformacionFirmaTodasPaginas Then
            '¿Hay que introducirles la firma visible a todas las páginas?
            'Cuidado! Si el archivo tiene muchas hojas, el tiempo de firma
            'puede resentirse y hacerse muy prologando
            Dim numPaginas As Integer
            numPaginas = sap.Stamper.Reader.NumberOfPages

            ' Pages are numbered from 1. The signing page is skipped because it already carries
            ' the real signature field.
            For cont As Integer = 1 To numPaginas
                If cont <> paginaFirma Then
                    'Se ubica la firma en la página con plantilla
                    Dim contenidoFirma As PdfContentByte

                    'Este es el contenido de la página en cuestión (puede tener varias capas)
                    contenidoFirma = sap.Stamper.GetOverContent(cont)

                    'Tomamos el ángulo original de la firma en la página de origen
                    Dim anguloFirmaFloat As Single = AnguloRotacionRectanguloFirmaVisible

                    'Creamos la plantilla de la firma
                    Dim anchoPlantilla, altoPlantilla, left, bottom As Single
                    anchoPlantilla = rectanguloOriginal.Width
                    altoPlantilla = rectanguloOriginal.Height
                    left = rectanguloOriginal.Left
                    bottom = rectanguloOriginal.Bottom

                    'Ahora sí generamos la plantilla con la firma visible
                    Dim plantillaFirma As PdfTemplate
                    ' The template matches the original, unrotated box, so every copy has the same
                    ' size whatever the page.
                    plantillaFirma = contenidoFirma.CreateTemplate(anchoPlantilla, altoPlantilla)

                    Dim ct2 As New ColumnText(plantillaFirma)
                    ct2.RunDirection = PdfWriter.RUN_DIRECTION_NO_BIDI
                    ct2.SetSimpleColumn(New Phrase(texto, fuente2), _
                                        0, _
                                        0, _
                                        anchoPlantilla, _
                                        altoPlantilla, _
                                        tam, _
                                        Element.ALIGN_LEFT)
                    ct2.Go()
                    ' Wrapping the template as an image lets it be rotated and positioned.
                    ' Interpolation only affects how viewers smooth it when scaling.
                    Dim plantilla As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(plantillaFirma)
                    plantilla.Interpolation = True

                    plantilla.ScaleAbsolute(anchoPlantilla, altoPlantilla)

                    ' The copy is turned by the same angle as the signature and placed at the
                    ' original lower-left corner. Unlike the real signature, it is plain page
                    ' content and not a signature field.
                    plantilla.RotationDegrees = anguloFirmaFloat
                    plantilla.SetAbsolutePosition(left, bottom)

                    contenidoFirma.AddImage(plantilla)
                End If
            Next

        End If

    End Sub

End Class
