' Converts raster images into single- or multi-page PDFs held in memory, and converts a TIFF file
' into a PDF on disk that it signs digitally. Every method first checks the shared validado flag,
' then calls ResolverRuta on the destination path before any work. Each image frame becomes one
' PDF page sized from its pixels and resolution. The frame is encoded as PNG and drawn at the page
' origin through the writer's direct content. The shared members m_PalabrasClave, oMetaDatos,
' m_UltimaExcepcion, the Excepciones table and the time-stamping settings feed or receive results
' from these methods.
Option Explicit On
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices

Imports iTextSharp
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Security.Cryptography.Pkcs
Imports System.Drawing.Text
Imports System.Drawing
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.X509
Imports Org.BouncyCastle.Security
Imports FreeImageAPI
Partial Public Class PdfNet



#Region " Licencia "

#End Region

#Region " Contenido de la firma "

#End Region

#Region " CONVERTIR TIFF A PDF "

    ''' <summary>
    ''' Builds a PDF in memory from an image stream and returns its bytes, or Nothing on any
    ''' failure, with the message left in m_UltimaExcepcion. The rutaPDF argument is only passed to
    ''' ResolverRuta; no file is written here.
    ''' </summary>
    <ComVisible(True)> _
   Public Function ConvertirImagenAPDF(ByVal rutaTiff As Stream, ByRef rutaPDF As String, ByVal ExtTiff As String, ByVal agnadirMetadatos As Boolean) As Byte()
        ' Without validation nothing is converted; entry 10 of Excepciones becomes the last error.
        If Not validado Then
            Me.m_UltimaExcepcion = Excepciones(10)
            Return Nothing
        End If

        'CREAMOS EL DIRECTORIO DESTINO SI NO EXISTE
        ResolverRuta(rutaPDF)

        Dim rectImage As iTextSharp.text.Rectangle
        Dim fimt As FIMULTIBITMAP
        Dim bmt As FIBITMAP
        Dim doc As Document
        ' Passed by reference to LoadMultiBitmapFromStream, which may fill it with the memory
        ' handle for the loaded stream.
        Dim fiTabla As FIMEMORY = Nothing
        Try
            ' Rewinds the stream so format detection and loading start at its first byte, wherever
            ' the caller left it.
            rutaTiff.Position = 0
            ' Any extension containing "tif" (".tif", ".TIFF") takes the multi-page path; every
            ' other extension is loaded as a single bitmap.
            If ExtTiff.ToLower.Contains("tif") Then
                fimt = FreeImage.LoadMultiBitmapFromStream(rutaTiff, FreeImage.GetFileTypeFromStream(rutaTiff), 0, fiTabla)

                ' Page 0 is locked before the document exists because its size sets the first page
                ' of the PDF.
                If Not fimt.IsNull And FreeImage.GetPageCount(fimt) > 0 Then
                    bmt = FreeImage.LockPage(fimt, 0)
                End If
            Else
                bmt = FreeImage.LoadFromStream(rutaTiff, FreeImage.GetFileTypeFromStream(rutaTiff))
            End If
            ' If no bitmap could be obtained, control skips to the final Return Nothing.
            If Not bmt.IsNull Then
                Dim ms As New MemoryStream()
                Try
                    ' Points are pixels times 72 divided by dots per inch, for example 2480 px at
                    ' 300 dpi gives 595.2 points, and 3508 px gives 841.92.
                    rectImage = New iTextSharp.text.Rectangle(72 * FreeImage.GetWidth(bmt) / FreeImage.GetResolutionX(bmt), 72 * FreeImage.GetHeight(bmt) / FreeImage.GetResolutionY(bmt))
                    doc = New Document(rectImage)
                    Dim wr As iTextSharp.text.pdf.PdfWriter = PdfWriter.GetInstance(doc, ms)
                    wr.SetPdfVersion(PdfWriter.PDF_VERSION_1_6)
                    ' Keywords are added while the document is still closed, before Open.
                    If Not String.IsNullOrEmpty(m_PalabrasClave) Then
                        doc.AddKeywords(m_PalabrasClave)
                    End If
                    Dim cb As iTextSharp.text.pdf.PdfContentByte
                    'XMP metadata
                    If oMetaDatos.bYaInicializado Then
                        ' Each entry of the Hashtable from oMetaDatos is copied into the PDF Info
                        ' dictionary as a name and a string, using ToString on both key and value.
                        If agnadirMetadatos Then
                            Dim linfo As Hashtable = oMetaDatos.ObtenerInfo
                            If Not linfo Is Nothing Then

                                Dim em As IDictionaryEnumerator = linfo.GetEnumerator
                                Dim item As DictionaryEntry
                                While em.MoveNext

                                    item = em.Current
                                    wr.Info.Put(New PdfName(item.Key.ToString), New PdfString(item.Value.ToString))
                                End While
                            End If
                        End If
                    End If

                    doc.Open()
                    Dim nPaginas As Integer = 1
                    ' A single bitmap leaves the count at 1; a multi-page TIFF yields one PDF page
                    ' per frame.
                    If Not fimt.IsNull Then
                        nPaginas = FreeImage.GetPageCount(fimt)
                    End If

                    cb = wr.DirectContent
                    For i As Integer = 0 To nPaginas - 1
                        ' Page 0 was locked and sized earlier. Later frames are locked here, and
                        ' SetPageSize must come before NewPage so the new page takes this frame's
                        ' size.
                        If i > 0 Then


                            bmt = FreeImage.LockPage(fimt, i)

                            If Not bmt.IsNull Then

                                doc.SetPageSize(New iTextSharp.text.Rectangle(72 * FreeImage.GetWidth(bmt) / FreeImage.GetResolutionX(bmt), 72 * FreeImage.GetHeight(bmt) / FreeImage.GetResolutionY(bmt)))
                                doc.NewPage()

                            End If
                        End If

                        If Not bmt.IsNull Then
                            Dim widthDPI As Integer = FreeImage.GetResolutionX(bmt)


                            Dim imgInMemStream As iTextSharp.text.Image

                            ' iText cannot read a FreeImage bitmap directly, so each frame is
                            ' encoded losslessly as PNG into a FreeImage memory stream and handed
                            ' to iText as bytes.
                            Dim hmem As UInteger = FreeImage.OpenMemory(IntPtr.Zero, 0)
                            FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_PNG, bmt, hmem, 0)

                            ' Get the address where the PNG data is stored in memory and the size of the stream.
                            Dim membuf As IntPtr = IntPtr.Zero
                            Dim sizeInBytes As Integer = 0
                            FreeImage.AcquireMemory(hmem, membuf, sizeInBytes)

                            ' Copy the unmanaged stream into a managed byte array.
                            Dim streamBytes(sizeInBytes) As Byte
                            ' The copy must happen before CloseMemory, because the buffer at
                            ' membuf belongs to hmem and is released with it.
                            Marshal.Copy(membuf, streamBytes, 0, sizeInBytes)

                            ' Close the memory stream.
                            FreeImage.CloseMemory(hmem)


                            'Obvio que esta fornada se va caminito al garbage collector...
                            imgInMemStream = iTextSharp.text.Image.GetInstance(streamBytes)
                            ' Scales the image so one pixel spans 72 / dpi points, matching the
                            ' page size. At 300 dpi this is 24 percent. Each axis is scaled by its
                            ' own resolution.
                            imgInMemStream.ScalePercent(72.0F / widthDPI * 100.0F, 72.0F / FreeImage.GetResolutionY(bmt) * 100.0F)
                            ' Placed at the bottom-left corner; since the image is scaled to the
                            ' page size, it covers the whole page.
                            imgInMemStream.SetAbsolutePosition(0, 0)
                            ' True asks iText to write the image inline in the page content stream
                            ' rather than as a separate image object.
                            cb.AddImage(imgInMemStream, True)


                            ' A single loaded bitmap is freed outright; a locked page is handed
                            ' back unchanged, with False meaning it is not written back to the
                            ' TIFF.
                            If fimt.IsNull Then
                                FreeImage.Unload(bmt)
                            Else
                                FreeImage.UnlockPage(fimt, bmt, False)
                            End If
                        End If
                    Next i

                    ' Releases the multi-page bitmap once all its pages have been copied into the
                    ' PDF.
                    If Not fimt.IsNull Then
                        FreeImage.CloseMultiBitmap(fimt, FREE_IMAGE_SAVE_FLAGS.DEFAULT)
                    Else

                    End If
                Catch ex As Exception
                    m_UltimaExcepcion = ex.Message
                    Return Nothing
                Finally
                    ' Closing the document finishes the PDF into ms; it runs even when the Catch
                    ' returns Nothing.
                    doc.Close()
                End Try
                ' Reached only after Close, so the array holds the complete PDF.
                Return ms.ToArray

            End If
        Catch ex As Exception
            ' Failures outside the page-drawing block, such as loading errors, are recorded here
            ' and end in Return Nothing.
            m_UltimaExcepcion = ex.Message
        End Try


        Return Nothing

    End Function
    ''' <summary>
    ''' Same conversion as the stream overload, but starting from a bitmap the caller has already
    ''' loaded, so there is no format detection or loading step.
    ''' </summary>
    <ComVisible(True)> _
Public Function ConvertirImagenAPDF(ByVal fTiff As FIBITMAP, ByRef rutaPDF As String, ByVal ExtTiff As String, ByVal agnadirMetadatos As Boolean) As Byte()
        If Not validado Then
            Me.m_UltimaExcepcion = Excepciones(10)
            Return Nothing
        End If

        'CREAMOS EL DIRECTORIO DESTINO SI NO EXISTE
        ResolverRuta(rutaPDF)

        Dim bmt As FIBITMAP
        Dim fimt As FIMULTIBITMAP
        Dim rectImage As iTextSharp.text.Rectangle
        Dim fiTabla As FIMEMORY = Nothing
        Dim doc As Document
        Try
            ' The caller's bitmap is used as is; its width and resolution size the single page.
            bmt = fTiff
            If Not bmt.IsNull Then
                Dim ms As New MemoryStream()
                Try

                    rectImage = New iTextSharp.text.Rectangle(72 * FreeImage.GetWidth(bmt) / FreeImage.GetResolutionX(bmt), 72 * FreeImage.GetHeight(bmt) / FreeImage.GetResolutionY(bmt))
                    doc = New Document(rectImage)
                    Dim wr As iTextSharp.text.pdf.PdfWriter = PdfWriter.GetInstance(doc, ms)
                    wr.SetPdfVersion(PdfWriter.PDF_VERSION_1_6)
                    If Not String.IsNullOrEmpty(m_PalabrasClave) Then
                        doc.AddKeywords(m_PalabrasClave)
                    End If
                    Dim cb As iTextSharp.text.pdf.PdfContentByte
                    'XMP metadata
                    If oMetaDatos.bYaInicializado Then
                        If agnadirMetadatos Then
                            Dim linfo As Hashtable = oMetaDatos.ObtenerInfo
                            If Not linfo Is Nothing Then

                                Dim em As IDictionaryEnumerator = linfo.GetEnumerator
                                Dim item As DictionaryEntry
                                While em.MoveNext

                                    item = em.Current
                                    wr.Info.Put(New PdfName(item.Key.ToString), New PdfString(item.Value.ToString))
                                End While
                            End If
                        End If
                    End If

                    doc.Open()
                    Dim nPaginas As Integer = 1
                    If Not fimt.IsNull Then
                        nPaginas = FreeImage.GetPageCount(fimt)
                    End If

                    cb = wr.DirectContent
                    For i As Integer = 0 To nPaginas - 1
                        If i > 0 Then


                            bmt = FreeImage.LockPage(fimt, i)

                            If Not bmt.IsNull Then

                                doc.SetPageSize(New iTextSharp.text.Rectangle(72 * FreeImage.GetWidth(bmt) / FreeImage.GetResolutionX(bmt), 72 * FreeImage.GetHeight(bmt) / FreeImage.GetResolutionY(bmt)))
                                doc.NewPage()

                            End If
                        End If

                        If Not bmt.IsNull Then
                            Dim widthDPI As Integer = FreeImage.GetResolutionX(bmt)


                            Dim imgInMemStream As iTextSharp.text.Image

                            Dim hmem As UInteger = FreeImage.OpenMemory(IntPtr.Zero, 0)
                            FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_PNG, bmt, hmem, 0)

                            ' Get the address where the PNG data is stored in memory and the size of the stream.
                            Dim membuf As IntPtr = IntPtr.Zero
                            Dim sizeInBytes As Integer = 0
                            FreeImage.AcquireMemory(hmem, membuf, sizeInBytes)

                            ' Copy the unmanaged stream into a managed byte array.
                            Dim streamBytes(sizeInBytes) As Byte
                            Marshal.Copy(membuf, streamBytes, 0, sizeInBytes)

                            ' Close the memory stream.
                            FreeImage.CloseMemory(hmem)


                            'Obvio que esta fornada se va caminito al garbage collector...
                            imgInMemStream = iTextSharp.text.Image.GetInstance(streamBytes)
                            imgInMemStream.ScalePercent(72.0F / widthDPI * 100.0F, 72.0F / FreeImage.GetResolutionY(bmt) * 100.0F)
                            imgInMemStream.SetAbsolutePosition(0, 0)
                            cb.AddImage(imgInMemStream, True)


                            ' With no multi-page bitmap, the passed bitmap is not unloaded here,
                            ' so the caller keeps ownership of it.
                            If fimt.IsNull Then

                            Else
                                FreeImage.UnlockPage(fimt, bmt, False)
                                FreeImage.Unload(bmt)
                            End If
                        End If
                    Next i

                    If Not fimt.IsNull Then
                        FreeImage.CloseMultiBitmap(fimt, FREE_IMAGE_SAVE_FLAGS.DEFAULT)


                    Else

                    End If
                Catch ex As Exception
                    m_UltimaExcepcion = ex.Message
                    Return Nothing
                Finally
                    ' As in the stream overload, Close completes the PDF in ms before its bytes
                    ' are returned.
                    doc.Close()
                End Try
                Return ms.ToArray

            End If
        Catch ex As Exception
            m_UltimaExcepcion = ex.Message
        End Try


        Return Nothing

    End Function

#End Region


#Region " Firmar PDF "


    'Función que sella digitalmente un archivo TIFF
    <ComVisible(True)> _
  Public Function ConvertirYFirmarTiff(ByVal rutaTiff As String, ByRef rutaPDF As String, ByVal rutCertificado As String, ByVal password As String, ByVal FirmaVisible As Boolean, ByVal bypass As Boolean) As Integer
        ' Converts a TIFF file to PDF in memory, then signs it into rutaPDF. It returns a code: 10
        ' when not validated, 3 when the file is missing or no image loads, 500 on conversion or
        ' store failure, 11 on a WebException, and 5 on other signing errors; otherwise it returns
        ' ResolverRuta's result.
        If Not validado Then
            Me.m_UltimaExcepcion = Excepciones(10)
            Return 10
        End If
        ' The input is checked before ResolverRuta runs, so a missing file leaves the destination
        ' untouched.
        If Not File.Exists(rutaTiff) Then
            Me.m_UltimaExcepcion = Excepciones(3)
            Return 3
        End If



        ' The result of ResolverRuta becomes the default return code, and it is kept when every
        ' later step succeeds.
        Dim iRet As Integer = 0
        'CREAMOS EL DIRECTORIO DESTINO SI NO EXISTE
        iRet = ResolverRuta(rutaPDF)

        Dim rectImage As iTextSharp.text.Rectangle
        Dim fi As FIMULTIBITMAP
        Dim bmt As FIBITMAP
        Dim doc As Document
        Dim archivoSalida As FileStream = Nothing
        Try

            If Path.GetExtension(rutaTiff).ToLower.Contains("tif") Then
                Dim fileFIF As FREE_IMAGE_FORMAT = FreeImage.GetFIFFromFilename(rutaTiff)
                ' Opened read-only with the cache kept in memory, so locked pages are never
                ' written back to the source file.
                fi = FreeImage.OpenMultiBitmap(fileFIF, rutaTiff, False, True, True, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                If Not fi.IsNull And FreeImage.GetPageCount(fi) > 0 Then
                    bmt = FreeImage.LockPage(fi, 0)
                End If
            Else
                ' Non-TIFF files are loaded as a single image, with the format detected by
                ' FreeImage.
                bmt = FreeImage.LoadEx(rutaTiff)
            End If
            If Not bmt.IsNull Then
                Dim ms As New MemoryStream()
                Dim wr As PdfWriter
                Try
                    rectImage = New iTextSharp.text.Rectangle(72 * FreeImage.GetWidth(bmt) / FreeImage.GetResolutionX(bmt), 72 * FreeImage.GetHeight(bmt) / FreeImage.GetResolutionY(bmt))
                    doc = New Document(rectImage)
                    wr = PdfWriter.GetInstance(doc, ms)

                    If Not String.IsNullOrEmpty(m_PalabrasClave) Then
                        doc.AddKeywords(m_PalabrasClave)
                    End If
                    ' No Info entries are added at this stage; metadata is attached later through
                    ' the stamper.
                    doc.Open()
                    Dim nPaginas As Integer = 1
                    If Not fi.IsNull Then
                        nPaginas = FreeImage.GetPageCount(fi)

                    End If
                    Dim cb As iTextSharp.text.pdf.PdfContentByte = wr.DirectContent
                    For i As Integer = 0 To nPaginas - 1
                        If i > 0 Then

                            bmt = FreeImage.LockPage(fi, i)

                            If Not bmt.IsNull Then

                                doc.SetPageSize(New iTextSharp.text.Rectangle(72 * FreeImage.GetWidth(bmt) / FreeImage.GetResolutionX(bmt), 72 * FreeImage.GetHeight(bmt) / FreeImage.GetResolutionY(bmt)))
                                doc.NewPage()

                            End If
                        End If

                        If Not bmt.IsNull Then
                            Dim widthDPI As Integer = FreeImage.GetResolutionX(bmt)


                            Dim imgInMemStream As iTextSharp.text.Image

                            Dim hmem As UInteger = FreeImage.OpenMemory(IntPtr.Zero, 0)
                            FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_PNG, bmt, hmem, 0)

                            ' Get the address where the PNG data is stored in memory and the size of the stream.
                            Dim membuf As IntPtr = IntPtr.Zero
                            Dim sizeInBytes As Integer = 0
                            FreeImage.AcquireMemory(hmem, membuf, sizeInBytes)

                            ' Copy the unmanaged stream into a managed byte array.
                            Dim streamBytes(sizeInBytes) As Byte
                            Marshal.Copy(membuf, streamBytes, 0, sizeInBytes)

                            ' Close the memory stream.
                            FreeImage.CloseMemory(hmem)


                            'Obvio que esta fornada se va caminito al garbage collector...
                            imgInMemStream = iTextSharp.text.Image.GetInstance(streamBytes)
                            imgInMemStream.ScalePercent(72.0F / widthDPI * 100.0F, 72.0F / FreeImage.GetResolutionY(bmt) * 100.0F)
                            imgInMemStream.SetAbsolutePosition(0, 0)
                            cb.AddImage(imgInMemStream, True)


                            If fi.IsNull Then
                                FreeImage.Unload(bmt)
                            Else
                                FreeImage.UnlockPage(fi, bmt, False)

                            End If
                        End If
                    Next i

                    If Not fi.IsNull Then
                        FreeImage.CloseMultiBitmap(fi, FREE_IMAGE_SAVE_FLAGS.DEFAULT)
                    Else

                    End If
                Catch ex As Exception
                    m_UltimaExcepcion = ex.Message
                    ' A conversion failure returns before any output file is created.
                    Return 500
                Finally
                    doc.Close()
                End Try


                Dim strCSV As String = String.Empty
                ' The hash-based code is computed over the unsigned PDF bytes. That happens when
                ' it is stored as metadata or when the custom visible text asks for the $CSV$
                ' placeholder; AndAlso skips the text check when custom text is off.
                If ponerMetadatoCSV OrElse (MostrarTextoPersonalizadoFirmaVisible AndAlso TextoPersonalizadoFirmaVisible.Contains("$CSV$")) Then
                    strCSV = obtenerHashDocumentoByteArrayYCertificado(rutCertificado, password, ms.ToArray)
                End If


                If ponerMetadatoCSV Then
                    If Not String.IsNullOrEmpty(strCSV) Then
                        ' The entry is removed before it is added, so repeated calls leave a
                        ' single CSV metadata value.
                        oMetaDatos.EliminarMetaDato(C_TituloMetadatoCSV)
                        oMetaDatos.AnnadirMetaDato(C_TituloMetadatoCSV, strCSV)
                    End If
                End If


                ' ms already holds the finished PDF, because doc.Close ran in the Finally above.
                Dim reader As PdfReader = New PdfReader(ms.ToArray)
                ' FileMode.Create replaces any existing file at rutaPDF.
                archivoSalida = New FileStream(rutaPDF, FileMode.Create, FileAccess.Write)
                ' The last argument, True, makes the signature an appended update. Passing Nothing
                ' as the temporary file keeps the signed output in memory until it is written.
                Dim stamper As PdfStamper = PdfStamper.CreateSignature(reader, archivoSalida, Nothing, Nothing, True)

                'XMP metadata
                If oMetaDatos.bYaInicializado Then
                    ' Info entries and the XMP stream come from oMetaDatos, including the CSV
                    ' entry added just above.
                    stamper.MoreInfo = oMetaDatos.ObtenerInfo
                    stamper.XmpMetadata = oMetaDatos.ObtenerStream
                End If

                Dim bSoftware As Boolean
                ' An existing file path means a PKCS#12 file. Any other value is treated as a
                ' certificate serial number to look up in the Windows certificate store.
                If File.Exists(rutCertificado) Then
                    bSoftware = True
                Else
                    bSoftware = False
                End If
                Dim store As Pkcs12Store
                If bSoftware Then
                    Using fsCertificado As New FileStream(rutCertificado, FileMode.Open, FileAccess.Read)
                        ' The password opens the PKCS#12 file; Using closes the file once the
                        ' store is loaded.
                        store = New Pkcs12Store(fsCertificado, password.ToCharArray())
                    End Using
                Else

                End If
                Try

                    Dim appearance As PdfSignatureAppearance = stamper.SignatureAppearance
                    Dim alias1 As String
                    If bSoftware Then
                        ' Stops at the first alias that holds a private key, and that entry's key
                        ' and chain are used.
                        For Each x As String In store.Aliases
                            alias1 = x
                            If store.IsKeyEntry(alias1) Then
                                Exit For
                            End If
                        Next
                        Dim pk As Org.BouncyCastle.Crypto.AsymmetricKeyParameter = store.GetKey(alias1).Key
                        Dim ce As X509CertificateEntry() = store.GetCertificateChain(alias1)
                        Dim i As Integer = ce.Length - 1
                        ' In VB the bound given is the upper index, so ce.Length - 1 creates an
                        ' array with exactly ce.Length slots.
                        Dim chain As Org.BouncyCastle.X509.X509Certificate() = New Org.BouncyCastle.X509.X509Certificate(i) {}
                        For k As Integer = 0 To ce.Length - 1
                            chain(k) = ce(k).Certificate
                        Next

                        ' Here the private key is given, so iText computes the signature itself
                        ' when the stamper is closed in Finally.
                        appearance.SetCrypto(pk, chain, Nothing, PdfSignatureAppearance.WINCER_SIGNED)
                        appearance.Reason = m_RazondeFirma 'Motivo
                        appearance.Location = m_Localizacion 'ESTABLEZCA AQUÍ EL LUGAR DE FIRMA
                        If FirmaVisible And FirmaVisible = True Then '/////AQUI COLOCAMOS EL RECTANGULO DE FIRMA VISIBLE

                            ' The common name of the first chain certificate is shown as the
                            ' signer in the visible box, along with the CSV text.
                            Dim SubName As String = PdfPKCS7.GetSubjectFields(chain(0)).GetField("CN")
                            realizarRectanguloFirmaVisible(appearance, SubName, strCSV)
                        End If

                        If usarServicioSelladoTiempo Then
                            Dim clabel As String = chain(0).SubjectDN.ToString
                            ' TSASign.SignHashed takes a .NET X509Certificate2. A new PKCS#12
                            ' holding only the leaf certificate and key is built in memory,
                            ' protected with the same password, and loaded back with Exportable so
                            ' the key can be read from it.
                            Dim p12 As New Pkcs12Store()
                            Dim certificatePkcs12Entry As New X509CertificateEntry(chain(0))
                            p12.SetCertificateEntry(clabel, certificatePkcs12Entry)

                            ' set the key entry for your private key '
                            p12.SetKeyEntry(clabel, New AsymmetricKeyEntry(pk), New X509CertificateEntry() {certificatePkcs12Entry})
                            ' saving, specifying a password for encrypting the certificate'
                            Dim random As New SecureRandom()
                            Dim certificateStream As New IO.MemoryStream()
                            p12.Save(certificateStream, password.ToCharArray(), random)
                            Dim certificateDotNet As New X509Certificate2(certificateStream.ToArray, password, X509KeyStorageFlags.Exportable)

                            ' On this path the stamper is not closed in Finally; the appearance is
                            ' passed to TSASign.SignHashed along with the time-stamping service
                            ' and its credentials.
                            TSASign.SignHashed(certificateDotNet, chain, appearance, Me.WebSelladoTiempo, Me.UsuarioSelladoTiempo, Me.PasswordSelladoTiempo)
                        End If
                    Else
                        Dim certs As X509Certificate2Collection
                        Dim almacen As X509Store
                        Dim x509Cert As X509Certificate2
                        Try
                            ' The default X509Store is the current user's personal store, searched
                            ' by serial number with False so invalid certificates are also
                            ' matched.
                            almacen = New X509Store
                            almacen.Open(OpenFlags.ReadOnly)
                            certs = almacen.Certificates.Find(X509FindType.FindBySerialNumber, rutCertificado, False)
                            If certs.Count > 0 Then
                                x509Cert = certs(0)
                            End If

                        Catch ex As Exception
                            m_UltimaExcepcion = ex.Message
                            ' Returning here still runs the enclosing Finally, which closes the
                            ' output file and deletes it if it is empty.
                            Return 500
                        Finally
                            almacen.Close()
                        End Try

                        Dim cs As New X509CertificateParser
                        Dim chain(0) As Org.BouncyCastle.X509.X509Certificate
                        ' If no certificate matched, x509Cert is Nothing and reading RawData fails
                        ' into the generic Catch, giving code 5.
                        chain(0) = cs.ReadCertificate(x509Cert.RawData)
                        ' No private key is passed, so the signature bytes are produced below from
                        ' the store certificate and written into the reserved space.
                        appearance.SetCrypto(Nothing, chain, Nothing, PdfSignatureAppearance.WINCER_SIGNED)
                        appearance.Reason = m_RazondeFirma 'Motivo
                        appearance.Location = m_Localizacion 'ESTABLEZCA AQUÍ EL LUGAR DE FIRMA
                        If FirmaVisible And FirmaVisible = True Then '/////AQUI COLOCAMOS EL RECTANGULO DE FIRMA VISIBLE

                            Dim SubName As String = PdfPKCS7.GetSubjectFields(chain(0)).GetField("CN")
                            realizarRectanguloFirmaVisible(appearance, SubName, strCSV)
                        End If

                        If usarServicioSelladoTiempo = False Then

                            ' The signature dictionary uses the Adobe.PPKMS filter with the
                            ' adbe.pkcs7.sha1 subfilter. It carries the signing date and the
                            ' signer's common name.
                            Dim dic As PdfSignature = New PdfSignature(PdfName.ADOBE_PPKMS, PdfName.ADBE_PKCS7_SHA1)
                            dic.Date = New PdfDate(appearance.SignDate)
                            dic.Name = PdfPKCS7.GetSubjectFields(chain(0)).GetField("CN")
                            ' VB compares Nothing to a string as an empty string, so both empty
                            ' and missing reason or location are left out.
                            If appearance.Reason <> Nothing Then
                                dic.Reason = appearance.Reason
                            End If
                            If appearance.Location <> Nothing Then
                                dic.Location = appearance.Location
                            End If
                            appearance.CryptoDictionary = dic

                            Dim csize As Integer = 4000
                            Dim exc As New Collections.Hashtable
                            ' Space is reserved for 4000 signature bytes written as hex: 4000 × 2
                            ' = 8000 digits plus 2 for the angle brackets gives 8002.
                            exc(PdfName.CONTENTS) = csize * 2 + 2
                            appearance.PreClose(exc)

                            ' SHA-1 is computed over the byte ranges iText exposes, meaning the
                            ' whole file except the reserved Contents. It is read in 8 KB blocks,
                            ' and TransformFinalBlock with zero length finishes the hash.
                            Dim sha As HashAlgorithm = New SHA1CryptoServiceProvider()
                            Dim s As Stream = appearance.RangeStream
                            Dim leidos As Integer = 0
                            Dim buff As Byte() = New Byte(8191) {}
                            leidos = s.Read(buff, 0, 8192)
                            Do While leidos > 0
                                sha.TransformBlock(buff, 0, leidos, buff, 0)
                                leidos = s.Read(buff, 0, 8192)
                            Loop
                            sha.TransformFinalBlock(buff, 0, 0)
                            Dim firmaDoc As Byte()


                            ' SignMsg receives only the digest and the certificate; its result
                            ' must fit in the 4000 reserved bytes.
                            firmaDoc = SignMsg(sha.Hash, x509Cert, False)
                            Dim outc As Byte() = New Byte(csize - 1) {}

                            ' The unused tail of the 4000 bytes stays zero, so the hex string
                            ' exactly fills the space reserved by PreClose.
                            Array.Copy(firmaDoc, 0, outc, 0, firmaDoc.Length)
                            Dim dic2 As PdfDictionary = New PdfDictionary()

                            dic2.Put(PdfName.CONTENTS, New PdfString(outc).SetHexWriting(True))
                            ' Writes the hex Contents into the reserved gap and finishes the
                            ' signed file.
                            appearance.Close(dic2)

                        Else
                            ' With time stamping, the store certificate itself and the one-element
                            ' chain go to TSASign.SignHashed.
                            TSASign.SignHashed(x509Cert, chain, appearance, WebSelladoTiempo, UsuarioSelladoTiempo, PasswordSelladoTiempo)
                        End If


                    End If

                Catch ex As System.Net.WebException

                    ' A WebException raised by network calls during signing gives code 11.
                    iRet = 11
                Catch ex As Exception

                    ' Any other signing failure, including a bad certificate lookup, gives code 5.
                    iRet = 5
                Finally
                    ' The stamper is closed here only for a file certificate without time
                    ' stamping; that Close is what signs the document.
                    If bSoftware Then
                        If Not usarServicioSelladoTiempo Then

                            stamper.Close()

                        End If
                    End If
                    ' The value -100 makes sure the file is not deleted when reading Length fails.
                    Dim length As Long = -100
                    Try

                        length = archivoSalida.Length

                        'cerrar
                        archivoSalida.Close()
                        ' An empty output means signing wrote nothing, so the empty file is
                        ' removed.
                        If length = 0 Then
                            File.Delete(rutaPDF)
                        End If
                    Catch ex As Exception

                    End Try


                End Try

            Else
                ' No bitmap could be obtained from the input, so it is reported as code 3, like a
                ' missing file.
                iRet = 3
            End If
        Catch ex As Exception
            m_UltimaExcepcion = ex.Message
            ' An output opened before the failure, such as a wrong certificate password, is closed
            ' and removed.
            If archivoSalida IsNot Nothing Then
                archivoSalida.Close()
                File.Delete(rutaPDF)
            End If
            Return 500
        End Try

        ' Every code that reaches this point, success included, replaces the last message with the
        ' Excepciones entry for that code.
        If Not iRet = 500 Then
            m_UltimaExcepcion = Excepciones(iRet)
        End If

        Return iRet
    End Function

#End Region

End Class
