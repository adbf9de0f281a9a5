' Converts a scanned image stream (a single- or multi-page TIFF, or another format FreeImage can
' read) into PDF pages held in memory. ConvertirYFirmarTiffEnMemoria then signs that PDF into a
' file named rutaPDF plus ".pdf", using either a PKCS#12 file or a certificate from the Windows
' store, optionally with a time-stamp service, a visible signature, a CSV metadata value and AES
' encryption. convertirPDFAEnMemoria builds a PDF/A-1B stream with an sRGB output intent and
' optional info entries, and returns it instead of signing. Both methods require validado, report
' failures through m_UltimaExcepcion and read shared settings such as oMetaDatos and
' m_PalabrasClave.
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Crypto
Imports System.Net
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Mail
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.exceptions
Imports System.Security.Cryptography.Pkcs

Imports Org.BouncyCastle.X509
Imports Org.BouncyCastle.Ocsp
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.Asn1.Ocsp
Imports Org.BouncyCastle.Asn1

Imports System.Text
Imports System.Security
Imports System.Collections.Generic

Imports System.Windows.Forms

Imports System.Runtime.InteropServices

Imports Org.BouncyCastle.Pkcs
Imports FreeImageAPI

Imports Org.BouncyCastle.Utilities.Collections
Imports System.Net.Security
Imports Org.BouncyCastle.Tsp

Imports Microsoft.VisualBasic.Logging

Partial Public Class PdfNet

#Region "Propiedades"

#End Region

#Region "Métodos"

    ''' <summary>
    ''' Metodo que convierte a PDF y firma un TIFF que se encuentra en un stream
    ''' </summary>
    ''' <param name="rutaTiff"></param>
    ''' <param name="rutaPDF"></param>
    ''' <param name="password"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ConvertirYFirmarTiffEnMemoria(ByVal rutaTiff As Stream, ByRef rutaPDF As String, ByVal rutCertificado As String, ByVal password As String, ByVal FirmaVisible As Boolean, ByVal ExtTiff As String, ByVal passwordEncriptacionPropietario As String, ByVal passwordEncriptacionUsuario As String) As Integer
        ' When validado is false nothing is read or written: the method returns code 10, and the
        ' message is taken from Excepciones(10).
        If Not validado Then
            m_UltimaExcepcion = Excepciones(10)
            Return 10
        End If

        ' Placeholder that is replaced by the output file's length in the signing Finally block; a
        ' length of 0 there causes the empty file to be deleted.
        Dim longitudfichero As Long = -100
        ' Holds ResolverRuta's result until a later step overwrites it. At the end, every code
        ' except 500 is also used as the index into Excepciones for the message.
        Dim codigoError As Int32 = 0

        'Ruta del security por si no está bien configurado por el GPO
        codigoError = ResolverRuta(rutaPDF)

        Dim pagRect As Rectangle
        Dim multipagina As FIMULTIBITMAP
        Dim bitmap As FIBITMAP

        Dim FIMemoryTiff As New FIMEMORY
        Dim document As Document = Nothing
        Dim writer As PdfWriter
        ' Stays Nothing until the output file is created, so the outer Catch can tell whether it
        ' has a file to close and delete.
        Dim fs As FileStream = Nothing

        Try
            'Condificion añadida para cargar el stream en todos los casos
            If ExtTiff.ToLower.Contains("tif") Then
                ' Extensions containing "tif" (for example ".tif" and ".tiff") are loaded as
                ' multi-page images, and page 0 is locked here. If the page count is 0, bitmap
                ' stays null and the method ends with code 3.
                multipagina = FreeImage.LoadMultiBitmapFromStream(rutaTiff, FreeImage.GetFileTypeFromStream(rutaTiff), FREE_IMAGE_LOAD_FLAGS.DEFAULT, FIMemoryTiff)
                If Not multipagina.IsNull Then
                    If (FreeImage.GetPageCount(multipagina) > 0) Then
                        bitmap = FreeImage.LockPage(multipagina, 0)
                    End If
                End If
            Else
                ' Any other extension loads a single image. multipagina stays null, so the page
                ' loop runs exactly once and the bitmap is unloaded rather than unlocked.
                bitmap = FreeImage.LoadFromStream(rutaTiff, FreeImage.GetFileTypeFromStream(rutaTiff))
            End If
            ' A null bitmap means the image could not be read. No PDF file is created and the code
            ' is 3.
            If Not bitmap.IsNull Then
                Dim mstream As New MemoryStream
                Try
                    ' Page size is pixels divided by dpi, times 72 points per inch. For example,
                    ' 2480×3508 px at 300 dpi gives 72*2480/300 = 595.2 by 841.92 points, which is
                    ' A4.
                    pagRect = New Rectangle(72 * FreeImage.GetWidth(bitmap) / FreeImage.GetResolutionX(bitmap), 72 * FreeImage.GetHeight(bitmap) / FreeImage.GetResolutionY(bitmap))
                    document = New Document(pagRect)
                    ' The unsigned PDF is written into mstream, and the PdfReader below re-reads
                    ' it from there for signing.
                    writer = PdfWriter.GetInstance(document, mstream)
                    writer.SetPdfVersion(PdfWriter.PDF_VERSION_1_6)
                    If Not String.IsNullOrEmpty(m_PalabrasClave) Then
                        document.AddKeywords(m_PalabrasClave)
                    End If

                    document.Open()
                    '
                    ' Transform each frame to a PDF page
                    '        
                    Dim pagina As Integer = 1
                    If Not multipagina.IsNull Then
                        pagina = FreeImage.GetPageCount(multipagina)
                    End If

                    Dim cb As PdfContentByte = writer.DirectContent

                    For p As Int32 = 0 To pagina - 1
                        If p > 0 Then
                            ' Later pages are locked one at a time. SetPageSize must come before
                            ' NewPage, because the new size only applies to the page NewPage
                            ' starts.
                            bitmap = FreeImage.LockPage(multipagina, p)
                            If Not bitmap.IsNull Then
                                document.SetPageSize(New Rectangle(72 * FreeImage.GetWidth(bitmap) / FreeImage.GetResolutionX(bitmap), 72 * FreeImage.GetHeight(bitmap) / FreeImage.GetResolutionY(bitmap)))
                                document.NewPage()
                            End If
                        End If
                        If Not bitmap.IsNull Then
                            ' Each axis is scaled by its own dpi, as the page size is.
                            Dim dpiScaleContent As Integer = FreeImage.GetResolutionX(bitmap)

                            Dim fiMemory1 As UInt32 = FreeImage.OpenMemory(IntPtr.Zero, 0)
                            ' Each page is re-encoded as PNG in a FreeImage memory block, whatever
                            ' the source format, so that iText can build an Image from the bytes.
                            FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_PNG, bitmap, fiMemory1, FREE_IMAGE_SAVE_FLAGS.DEFAULT)

                            Dim bmpptr As IntPtr = IntPtr.Zero
                            Dim bmpSize As Integer = 0

                            ' AcquireMemory returns a pointer into FreeImage's own buffer. The
                            ' bytes are copied into a managed array before CloseMemory releases
                            ' that buffer.
                            FreeImage.AcquireMemory(fiMemory1, bmpptr, bmpSize)
                            Dim data As Byte() = New Byte(bmpSize) {}
                            Marshal.Copy(bmpptr, data, 0, bmpSize)
                            FreeImage.CloseMemory(fiMemory1)

                            ' With ScalePercent(72/dpi*100), a 2480 px wide page at 300 dpi is
                            ' drawn at 24%, which is 595.2 points. The image therefore exactly
                            ' fills the page set above, anchored at the origin.
                            Dim img As Image = Image.GetInstance(data)
                            ' Si queremos escalar la imagen.
                            img.ScalePercent((72 / dpiScaleContent) * 100, (72 / FreeImage.GetResolutionY(bitmap)) * 100)

                            ' Establecemos la posición de la imagen.
                            img.SetAbsolutePosition(0, 0)

                            ' Añadimos el dibujo al documento.
                            cb.AddImage(img, True)

                            ' A standalone bitmap is freed with Unload. A page of a multi-page
                            ' bitmap is unlocked with False, so nothing is written back to the
                            ' source.
                            If multipagina.IsNull Then
                                FreeImage.Unload(bitmap)
                            Else
                                FreeImage.UnlockPage(multipagina, bitmap, False)
                            End If
                        End If
                    Next

                    If Not multipagina.IsNull Then
                        FreeImage.CloseMultiBitmap(multipagina)
                    Else
                    End If
                Catch ex As Exception
                    m_UltimaExcepcion = ex.Message
                    ' Returns 500 directly, skipping the Excepciones mapping at the end. The
                    ' Finally block still closes the document.
                    Return 500
                Finally
                    ' Closing the document ends the PDF and also closes mstream.
                    ' MemoryStream.ToArray still works after close, and the code below relies on
                    ' that.
                    document.Close()
                End Try

                'obtencion del csv
                Dim valorCSV As String = String.Empty
                ' The CSV value is derived from the unsigned PDF bytes and the certificate. It is
                ' computed only when it will be stored as metadata or substituted for "$CSV$" in
                ' the visible signature text.
                If ponerMetadatoCSV OrElse (MostrarTextoPersonalizadoFirmaVisible AndAlso TextoPersonalizadoFirmaVisible.Contains("$CSV$")) Then
                    valorCSV = obtenerHashDocumentoByteArrayYCertificado(rutCertificado, password, mstream.ToArray)
                End If

                If ponerMetadatoCSV Then
                    If Not String.IsNullOrEmpty(valorCSV) Then
                        ' The existing CSV entry is removed before the new one is added, so
                        ' repeated calls leave a single entry.
                        oMetaDatos.EliminarMetaDato(C_TituloMetadatoCSV)
                        oMetaDatos.AnnadirMetaDato(C_TituloMetadatoCSV, valorCSV)
                    End If
                End If

                Dim stamper As PdfStamper
                ' FileMode.Create overwrites any existing file with the same name.
                fs = New FileStream(rutaPDF & ".pdf", FileMode.Create, FileAccess.Write)

                Dim reader As PdfReader
                ' When an owner password is given, it is supplied to PdfReader as ASCII bytes.
                If String.IsNullOrEmpty(passwordEncriptacionPropietario) Then
                    reader = New PdfReader(mstream.ToArray)
                Else
                    reader = New PdfReader(mstream.ToArray, Encoding.ASCII.GetBytes(passwordEncriptacionPropietario))
                End If

                'Salvaguarda para que no se cierre el stamper en el caso de firma PADES
                Dim esPades As Boolean = IsPDFADocument(reader)

                ' The stamper works in append mode for PDF/A documents or when no encryption is
                ' requested. Otherwise the file is fully rewritten, which allows SetEncryption to
                ' apply AES-128 with both passwords and only printing allowed.
                If esPades Or String.IsNullOrEmpty(passwordEncriptacionPropietario) Then
                    stamper = PdfStamper.CreateSignature(reader, fs, vbNullChar, Nothing, True)
                Else
                    stamper = PdfStamper.CreateSignature(reader, fs, vbNullChar, Nothing, False)

                    stamper.SetEncryption(System.Text.Encoding.ASCII.GetBytes(passwordEncriptacionUsuario), System.Text.Encoding.ASCII.GetBytes(passwordEncriptacionPropietario), PdfWriter.ALLOW_PRINTING, PdfWriter.ENCRYPTION_AES_128)
                End If

                'Soporte expermiental para PDFAs
                If oMetaDatos.bYaInicializado Then
                    ' Only applied once oMetaDatos has been initialised; it sets both the info
                    ' dictionary and the XMP stream.
                    stamper.MoreInfo = oMetaDatos.ObtenerInfo
                    stamper.XmpMetadata = oMetaDatos.ObtenerStream
                End If

                'Obtenemos el keystore del certificado para guardar la firma
                Dim esCert As Boolean = System.IO.File.Exists(rutCertificado)
                ' A PKCS#12 keystore is loaded only when rutCertificado names an existing file.
                ' Otherwise the same string is used further down as a serial number to search the
                ' Windows store.
                Dim Pk12 As Pkcs12Store
                If esCert Then
                    Using p12 As New FileStream(rutCertificado, FileMode.Open, FileAccess.Read)
                        Pk12 = New Pkcs12Store(p12, password.ToCharArray())
                    End Using
                Else
                    'Buscamos el certificado en el cajón de "Personal" de Windows
                End If

                Dim [alias] As String
                Try
                    Dim sap As PdfSignatureAppearance = stamper.SignatureAppearance

                    If esCert Then
                        ' The first alias that holds a private key is chosen. Its key and
                        ' certificate chain are then used for the signature.
                        Dim enumerator As System.Collections.IEnumerator = Pk12.Aliases.GetEnumerator()
                        While enumerator.MoveNext()
                            [alias] = CType(enumerator.Current, String)
                            If Pk12.IsKeyEntry([alias]) Then
                                Exit While
                            End If
                        End While

                        Dim AsimetricKey As Org.BouncyCastle.Crypto.AsymmetricKeyParameter = Pk12.GetKey([alias]).Key
                        Dim chain As Org.BouncyCastle.Pkcs.X509CertificateEntry() = Pk12.GetCertificateChain([alias])
                        Dim ChainLength As Int32 = chain.Length - 1
                        ' VB array bounds are inclusive, so ChainLength (Length - 1) sizes the
                        ' array to exactly the chain's length.
                        Dim signCert As Org.BouncyCastle.X509.X509Certificate() = New Org.BouncyCastle.X509.X509Certificate(ChainLength) {}

                        For lp As Int32 = 0 To chain.Length - 1
                            signCert(lp) = chain(lp).Certificate
                        Next

                        ' Because the private key is supplied here, iText computes the signature
                        ' itself when the stamper is closed in the Finally block.
                        sap.SetCrypto(AsimetricKey, signCert, Nothing, PdfSignatureAppearance.WINCER_SIGNED)
                        sap.Reason = m_RazondeFirma
                        sap.Location = m_Localizacion

                        'Crear firma visible con el Subject del Certificado
                        If FirmaVisible Then
                            ' The visible signature shows the CN of the first certificate in the
                            ' chain, together with the CSV value if there is one.
                            Dim Holder As String = PdfPKCS7.GetSubjectFields(signCert(0)).GetField("CN")
                            realizarRectanguloFirmaVisible(sap, Holder, valorCSV)
                        End If

                        If usarServicioSelladoTiempo Then
                            ' A new keystore is built holding the chosen key with only the
                            ' signer's own certificate, stored under its subject DN. The full
                            ' chain is passed to TSASign separately.
                            Dim p12Firma As New Pkcs12Store()
                            Dim aliasFirma As String = signCert(0).SubjectDN.ToString()
                            Dim c As X509CertificateEntry = New X509CertificateEntry(signCert(0))
                            p12Firma.SetCertificateEntry(aliasFirma, c)
                            p12Firma.SetKeyEntry(aliasFirma, New AsymmetricKeyEntry(AsimetricKey), New X509CertificateEntry() {c})

                            Dim SecureRandom = New Org.BouncyCastle.Security.SecureRandom()
                            Dim stream As New MemoryStream
                            p12Firma.Save(stream, password.ToCharArray(), SecureRandom)

                            ' Saves the key and certificate to an in-memory PKCS#12 and reloads it
                            ' with the same password. This turns the Bouncy Castle key into an
                            ' X509Certificate2 with a private key, which TSASign takes.
                            Dim certFirmador As New X509Certificate2(stream.ToArray, password, X509KeyStorageFlags.Exportable)
                            TSASign.SignHashed(certFirmador, signCert, sap, WebSelladoTiempo, UsuarioSelladoTiempo, PasswordSelladoTiempo)
                        End If
                    Else
                        '********************************
                        'La firma se está haciendo con un certificado en el almacen de Windows sin tener la clave privada del certificado
                        'Documentación obtenida de un artículo sobre firma de PDF con iTextSharp
                        'Modificado ligeramente para parametrizar el certificado activamente.
                        '********************************

                        Dim certificado As X509Certificate2
                        ' The parameterless X509Store opens the current user's personal store. It
                        ' is closed in Finally even when the search throws.
                        Dim x509stFirma As New X509Store
                        Try
                            x509stFirma.Open(OpenFlags.ReadOnly)
                            Dim nombreCertificadoFirmaDigital As String = rutCertificado
                            ' Matches by serial number. With validOnly False, a certificate is
                            ' returned even if it fails chain or expiry checks.
                            Dim certcoll As X509Certificate2Collection = x509stFirma.Certificates.Find(X509FindType.FindBySerialNumber, nombreCertificadoFirmaDigital, False)
                            If certcoll.Count > 0 Then
                                certificado = certcoll(0)
                            End If
                        Catch ex As Exception
                            m_UltimaExcepcion = ex.Message
                            codigoError = 500
                            Return codigoError
                        Finally
                            x509stFirma.Close()
                        End Try

                        Dim rdr As New Org.BouncyCastle.X509.X509CertificateParser()

                        ' The chain contains only the store certificate, parsed from its raw DER
                        ' bytes into a Bouncy Castle certificate for iText.
                        Dim chain As Org.BouncyCastle.X509.X509Certificate() = {rdr.ReadCertificate(certificado.RawData)}

                        ' No private key is given, so the signature bytes must be produced outside
                        ' iText and inserted by the steps below.
                        sap.SetCrypto(Nothing, chain, Nothing, PdfSignatureAppearance.WINCER_SIGNED)
                        sap.Reason = m_RazondeFirma
                        sap.Location = m_Localizacion

                        If FirmaVisible Then
                            Dim Holder As String = PdfPKCS7.GetSubjectFields(chain(0)).GetField("CN")
                            realizarRectanguloFirmaVisible(sap, Holder, valorCSV)
                        End If

                        If Not usarServicioSelladoTiempo Then
                            '1) metodo NTS
                            '2º) metodo COSTE
                            '*********************
                            'Join the signature dictionary and the signature widget of 
                            'a banner field into one object
                            '*********************
                            Dim dic As New PdfSignature(PdfName.ADOBE_PPKLITE, PdfName.ADBE_PKCS7_DETACHED)
                            ' A detached PKCS#7 signature dictionary is built, with its date,
                            ' signer CN, reason and location taken from the appearance.
                            dic.Date = New PdfDate(sap.SignDate)
                            dic.Name = PdfPKCS7.GetSubjectFields(chain(0)).GetField("CN")
                            Try
                                If sap.Reason <> Nothing Then
                                    dic.Reason = sap.Reason
                                End If
                                If sap.Location <> Nothing Then
                                    dic.Location = sap.Location
                                End If

                                sap.CryptoDictionary = dic

                                Dim contentEstimated As Int32 = 4000
                                Dim exc As New Collections.Hashtable()
                                ' 4000 bytes are reserved for the signature. Written as hex with
                                ' two characters per byte plus the two angle brackets, Contents
                                ' takes 4000*2+2 = 8002 characters.
                                exc(PdfName.CONTENTS) = contentEstimated * 2 + 2

                                ' PreClose writes the document with the Contents placeholder,
                                ' which makes the byte ranges to be signed available through
                                ' RangeStream.
                                sap.PreClose(exc)

                                'Genera una firma del documento según el certificado que se le pasa por parametro.
                                'NOTA IMPORTANTE: No usar la propiedad usarServicioSelladoTiempo ni pasar parámetros
                                '                 relacionados con dicha funcionalidad. Se generará un error.
                                '-----------------------------------------------------------------------------------
                                Dim sha1 As HashAlgorithm = New SHA256Managed()
                                ' Every signed byte range is streamed in 8192-byte chunks into a
                                ' SHA-256 hash.
                                Dim rg As Stream = sap.RangeStream
                                Dim read As Int32 = 0
                                Dim buff As Byte() = New Byte(8191) {}
                                read = rg.Read(buff, 0, 8192)

                                While read > 0
                                    sha1.TransformBlock(buff, 0, read, buff, 0)
                                    read = rg.Read(buff, 0, 8192)
                                End While

                                ' A zero-length final block completes the hash without adding any
                                ' data.
                                sha1.TransformFinalBlock(buff, 0, 0)
                                Dim pk As Byte() = SignMsg(sha1.Hash, certificado, True)

                                ' The signature bytes are copied into a zero-filled array of
                                ' exactly the reserved size, so the hex string fills the
                                ' placeholder. A result longer than 4000 bytes makes Array.Copy
                                ' throw.
                                Dim outc As Byte() = New Byte(contentEstimated - 1) {}

                                Array.Copy(pk, 0, outc, 0, pk.Length)

                                Dim dic2 As New PdfDictionary()
                                dic2.Put(PdfName.CONTENTS, New PdfString(outc).SetHexWriting(True))

                                ' Closing with Contents replaces the placeholder and completes the
                                ' signed file.
                                sap.Close(dic2)
                            Catch
                                ' If any step of the external signing fails, the appearance is
                                ' closed with the signature dictionary alone.
                                sap.Close(dic)
                            End Try
                        Else
                            'metodo 3
                            TSASign.SignHashed(certificado, chain, sap, WebSelladoTiempo, UsuarioSelladoTiempo, PasswordSelladoTiempo)
                        End If

                        'Firma con el certificado en el almacen de windows
                        '********************************

                    End If
                Catch ex As WebException
                    'Error de servicio no disponible.
                    codigoError = 11
                Catch ex As Exception
                    'Fallo en el ocsp.
                    codigoError = 5
                Finally
                    ' Only the keystore-file path without a time stamp closes the stamper here.
                    ' The other paths do not close it in this block.
                    If (esCert AndAlso Not usarServicioSelladoTiempo) Then
                        'Porque cuando se firmaba con el certificado del almacen en el stamper.close() nos daba una excepcion
                        stamper.Close()
                    End If
                    Try
                        longitudfichero = fs.Length
                        fs.Close()
                        ' An empty file means nothing was written, so it is deleted instead of
                        ' being left as an empty PDF.
                        If longitudfichero = 0 Then
                            System.IO.File.Delete(rutaPDF & ".pdf")
                        End If
                    Catch ex As Exception
                    End Try
                End Try
            Else
                ' Reached when the image could not be loaded; no output file exists.
                codigoError = 3
            End If
        Catch ex As Exception
            'Fallo al convertir TIFF.
            m_UltimaExcepcion = ex.Message
            codigoError = 500
            ' An output opened before the failure is closed and removed.
            If fs IsNot Nothing Then
                fs.Close()
                System.IO.File.Delete(rutaPDF & ".pdf")
            End If
            ' The log is best effort: a machine without its folder still gets code 500.
            Try
                Dim sw As System.IO.StreamWriter
                sw = My.Computer.FileSystem.OpenTextFileWriter("c:\TEMP\logwebapi.txt", True)
                sw.WriteLine(m_UltimaExcepcion)
                sw.Close()
            Catch
            End Try
        End Try

        ' A 500 code keeps the exception's own message. Every other code, including 0, takes its
        ' text from Excepciones.
        If codigoError <> 500 Then
            m_UltimaExcepcion = Excepciones(codigoError)
        End If
        Return (codigoError)

    End Function

    Public Function ConvertirYFirmarTiffEnMemoria(ByVal rutaTiff As Stream, ByRef rutaPDF As String, ByVal rutCertificado As String, ByVal password As String, ByVal ExtTiff As String) As Integer
        ' Convenience overload that signs with no visible signature and no encryption.
        Return ConvertirYFirmarTiffEnMemoria(rutaTiff, rutaPDF, rutCertificado, password, False, ExtTiff, "", "")
    End Function ' ConvertirYFirmarTIFF 

    ''' <summary>
    ''' Returns a new stream with the PDF/A document, or Nothing if the caller is not validated, the
    ''' image cannot be read, or any step fails. In that last case m_UltimaExcepcion holds the
    ''' details.
    ''' </summary>
    Public Function convertirPDFAEnMemoria(ByVal rutaTiff As Stream, ByVal extTiff As String, Optional ByVal agnadirMetadatos As Boolean = False) As Stream
        Dim errorEnGeneracionStream As Boolean = False

        Dim pagRect As Rectangle
        Dim multipagina As FIMULTIBITMAP
        Dim bitmap As FIBITMAP

        If Not validado Then
            m_UltimaExcepcion = Excepciones(10)
            Return Nothing
        End If

        errorEnGeneracionStream = False
        Dim mstream As New MemoryStream
        Dim document As Document = Nothing
        Dim writer As PdfWriter
        Dim dcb As PdfContentByte

        Dim FIMemoryTiff As New FIMEMORY
        Try
            Try
                If extTiff.ToLower.Contains("tif") Then
                    multipagina = FreeImage.LoadMultiBitmapFromStream(rutaTiff, FreeImage.GetFileTypeFromStream(rutaTiff), FREE_IMAGE_LOAD_FLAGS.DEFAULT, FIMemoryTiff)
                    If Not multipagina.IsNull Then
                        If (FreeImage.GetPageCount(multipagina) > 0) Then
                            bitmap = FreeImage.LockPage(multipagina, 0)
                        End If
                    End If
                Else
                    bitmap = FreeImage.LoadFromStream(rutaTiff, FreeImage.GetFileTypeFromStream(rutaTiff))
                End If

                If Not bitmap.IsNull Then
                    pagRect = New Rectangle(72 * FreeImage.GetWidth(bitmap) / FreeImage.GetResolutionX(bitmap), 72 * FreeImage.GetHeight(bitmap) / FreeImage.GetResolutionY(bitmap))
                    document = New Document(pagRect)
                    writer = PdfWriter.GetInstance(document, mstream)
                    'Ponemos el PDF-A
                    writer.PDFXConformance = PdfWriter.PDFA1B 'PDFA1B

                    Dim numeroPaginas As Int32 = 1
                    If Not multipagina.IsNull Then
                        numeroPaginas = FreeImage.GetPageCount(multipagina)
                    End If


                    document.Open()

                    'Metemos propiedades pdfa
                    writer.CreateXmpMetadata()
                    ' Info entries are copied only when metadata is initialised and the caller
                    ' asked for them. Each key becomes a PdfName and each value a PdfString.
                    If oMetaDatos.bYaInicializado Then
                        If agnadirMetadatos Then
                            Dim salida As Hashtable = oMetaDatos.ObtenerInfo
                            If salida IsNot Nothing Then
                                Dim myEnumerator As IDictionaryEnumerator = salida.GetEnumerator()

                                While myEnumerator.MoveNext
                                    Dim entrada As DictionaryEntry = CType(myEnumerator.Current, DictionaryEntry)
                                    writer.Info.Put(New PdfName(entrada.Key.ToString()), New PdfString(entrada.Value.ToString()))
                                End While
                            End If
                        End If

                    End If

                    'Metemos el ouputintent sRGB (evitar a toda costa errores de color) (errores de color:8002)
                    Dim OI As New PdfDictionary(PdfName.OUTPUTINTENT)
                    ' PDF/A-1 requires an output intent. This one declares sRGB and embeds the ICC
                    ' profile below as its destination profile.
                    OI.Put(PdfName.OUTPUTCONDITIONIDENTIFIER, New PdfString("sRGB IEC61966-2.1"))
                    OI.Put(PdfName.INFO, New PdfString("sRGB IEC61966-2.1"))
                    OI.Put(PdfName.S, PdfName.GTS_PDFA1)
                    Dim folder As String = Environment.GetFolderPath(Environment.SpecialFolder.System)
                    ' The sRGB profile is read from the Windows system colour folder, so the
                    ' method depends on that file being present.
                    Dim icc As ICC_Profile = ICC_Profile.GetInstance(folder & "\spool\drivers\color\sRGB Color Space Profile.icm")

                    Dim pdfIcc As New PdfICCBased(icc)
                    ' The Alternate entry is removed from the ICC stream before it is added to the
                    ' body and referenced from the catalog.
                    pdfIcc.Remove(PdfName.ALTERNATE)
                    OI.Put(PdfName.DESTOUTPUTPROFILE, writer.AddToBody(pdfIcc).IndirectReference)
                    writer.ExtraCatalog.Put(PdfName.OUTPUTINTENTS, New PdfArray(OI))


                    dcb = writer.DirectContent

                    For p As Int32 = 0 To numeroPaginas - 1
                        '
                        ' Transform each frame to a PDF page
                        '        
                        If p > 0 Then
                            bitmap = FreeImage.LockPage(multipagina, p)
                            If Not bitmap.IsNull Then
                                document.SetPageSize(New Rectangle(72 * FreeImage.GetWidth(bitmap) / FreeImage.GetResolutionX(bitmap), 72 * FreeImage.GetHeight(bitmap) / FreeImage.GetResolutionY(bitmap)))
                                document.NewPage()
                            End If
                        End If
                        If Not bitmap.IsNull Then
                            Dim dpiScaleContent As Int32 = FreeImage.GetResolutionX(bitmap)

                            Dim fiMemory1 As UInt32 = FreeImage.OpenMemory(IntPtr.Zero, 0)

                            ' The re-encoding format follows the extension: TIFF for "tif" names,
                            ' JPEG for .jpg/.jpeg, PNG for .png, and BMP for anything else.
                            If extTiff.ToLower.Contains("tif") Then
                                FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_TIFF, bitmap, fiMemory1, FREE_IMAGE_SAVE_FLAGS.DEFAULT)
                            ElseIf (extTiff.ToLower = ".jpg" OrElse extTiff.ToLower = ".jpeg") Then
                                FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_JPEG, bitmap, fiMemory1, FREE_IMAGE_SAVE_FLAGS.DEFAULT)
                            ElseIf extTiff.ToLower = ".png" Then
                                FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_PNG, bitmap, fiMemory1, FREE_IMAGE_SAVE_FLAGS.DEFAULT)
                            Else
                                FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_BMP, bitmap, fiMemory1, FREE_IMAGE_SAVE_FLAGS.DEFAULT)
                            End If


                            Dim bmpptr As IntPtr = IntPtr.Zero
                            Dim bmpSize As Int32 = 0

                            FreeImage.AcquireMemory(fiMemory1, bmpptr, bmpSize)

                            ' If the chosen encoder produced no bytes, the page is encoded again
                            ' as BMP and the memory block is re-acquired.
                            If bmpSize = 0 Then
                                FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_BMP, bitmap, fiMemory1, FREE_IMAGE_SAVE_FLAGS.DEFAULT)
                                bmpptr = IntPtr.Zero
                                bmpSize = 0
                                FreeImage.AcquireMemory(fiMemory1, bmpptr, bmpSize)
                            End If

                            Dim data As Byte() = New Byte(bmpSize) {}
                            Marshal.Copy(bmpptr, data, 0, bmpSize)
                            FreeImage.CloseMemory(fiMemory1)

                            Dim img As Image = Image.GetInstance(data)
                            ' Si queremos escalar la imagen.
                            img.ScalePercent((72 / dpiScaleContent) * 100, (72 / FreeImage.GetResolutionY(bitmap)) * 100)

                            ' Establecemos la posición de la imagen.
                            img.SetAbsolutePosition(0, 0)

                            ' Añadimos el dibujo al documento.
                            dcb.AddImage(img, True)

                            If multipagina.IsNull Then
                                FreeImage.Unload(bitmap)
                            Else
                                FreeImage.UnlockPage(multipagina, bitmap, False)
                            End If
                        End If
                    Next
                    If Not multipagina.IsNull Then
                        FreeImage.CloseMultiBitmap(multipagina)
                    Else
                    End If

                Else
                    ' Returns before any document exists. The Finally block then finds document
                    ' Nothing and skips Close.
                    Return Nothing
                End If

            Catch ex As Exception
                m_UltimaExcepcion = ex.ToString
                errorEnGeneracionStream = True
            End Try
        Finally
            Try
                Try
                    If document IsNot Nothing Then
                        document.Close()
                    End If
                Catch ex As Exception
                    ' A Close failure is appended to an earlier error rather than replacing it. If
                    ' there was no earlier error, it becomes the error and sets the flag.
                    If errorEnGeneracionStream Then
                        m_UltimaExcepcion += vbNewLine & "Puede que que document.Close() no se haya ejecutado correctamente. Excepcion: " & ex.ToString
                    Else
                        m_UltimaExcepcion = "Puede que que document.Close() no se haya ejecutado correctamente. Excepcion: " & ex.ToString
                        errorEnGeneracionStream = True
                    End If
                End Try
                GC.Collect() 'Esto es por si esto tiene problemas de rendimiento en el SERVER
                GC.WaitForPendingFinalizers()
            Catch ex As Exception
                If errorEnGeneracionStream Then
                    m_UltimaExcepcion += vbNewLine & "Puede que que FileStream.Close() no se haya ejecutado correctamente. Excepcion: " & ex.ToString
                Else
                    m_UltimaExcepcion = ex.ToString
                    errorEnGeneracionStream = True
                End If
            End Try
        End Try
        ' Any error recorded in the steps above, including during Close, discards the stream and
        ' returns Nothing.
        If errorEnGeneracionStream Then
            Return Nothing
        End If

        ' Closing the document also closed mstream, so the caller gets a readable copy.
        Return New MemoryStream(mstream.ToArray())
    End Function

#End Region

End Class
