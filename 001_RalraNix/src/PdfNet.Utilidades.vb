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
    ''' <summary>
    ''' Builds a CMS (PKCS #7) signature over msg with the certificate's private key and returns the
    ''' encoded bytes. With detached True the content is left out, so a verifier must supply msg
    ''' again; with False it travels inside the result.
    ''' </summary>
    Public Function SignMsg(ByVal msg As Byte(), ByVal signerCert As X509Certificate2, ByVal detached As Boolean) As Byte()
        Dim infoContenido As New ContentInfo(msg)
        Dim cmsFirmado As New SignedCms(infoContenido, detached)
        Dim firmante As New CmsSigner(signerCert)
        ' EndCertOnly embeds only the signer's own certificate and not its chain, so a verifier
        ' has to find the issuing certificates elsewhere.
        firmante.IncludeOption = X509IncludeOption.EndCertOnly
        ' The False argument lets the platform show a prompt, such as a PIN or key-access dialog,
        ' while the private key is used.
        cmsFirmado.ComputeSignature(firmante, False)
        Return cmsFirmado.Encode()
    End Function

    ''' <summary>
    ''' Lets the user pick one certificate from the personal store through the platform's selection
    ''' dialog. Returns 0 with cert set, 1 when the store is empty, or 500 with the exception
    ''' message in m_UltimaExcepcion for any failure, a cancelled dialog included.
    ''' </summary>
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
    ''' <summary>
    ''' Hands back the PDF's Info dictionary (Title, Author, Keywords and so on); a missing file
    ''' gives 3 before any reader is made.
    ''' </summary>
    Public Function LeerMetadatos(ByVal pdf As String, ByRef metadatos As Hashtable) As Integer
        If Not File.Exists(pdf) Then
            m_UltimaExcepcion = Excepciones(3)
            Return 3
        End If
        ' The reader is created outside the Try, so a file that PdfReader cannot parse raises its
        ' exception to the caller rather than giving 500.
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
    ''' <summary>
    ''' Same checks and codes as the Hashtable overload, but wraps the Info dictionary in a
    ''' CMetaDatos.
    ''' </summary>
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
    ''' <summary>
    ''' Rewrites the PDF in place with strPalabrasClave as its Keywords metadata, copying each page
    ''' into a new document in a temp file that then overwrites the source. Codes: 10 when validado
    ''' is False, 3 for an empty or missing path, 6 for empty keywords, 7 when the file is not a
    ''' readable PDF, 8 when it holds signatures, 500 otherwise on error, 0 on success.
    ''' </summary>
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
            ' A file with signature fields is refused untouched, since copying its pages into a
            ' fresh document would not carry the signatures across.
            If reader.AcroFields IsNot Nothing Then
                If reader.AcroFields.GetSignatureNames() IsNot Nothing AndAlso reader.AcroFields.GetSignatureNames().Count > 0 Then
                    reader.Close()
                    m_UltimaExcepcion = Excepciones(8)
                    Return 8
                End If
            End If
            ' Output goes to a temp file because the reader still holds the source open; the
            ' source is replaced only after both are closed.
            Dim rutaFicheroFirmadoTemporal As String = Path.GetTempFileName()
            Dim documento As Document = New Document(reader.GetPageSizeWithRotation(1), 18, 18, 18, 18)
            Dim copy As PdfWriter = PdfWriter.GetInstance(documento, New FileStream(rutaFicheroFirmadoTemporal, FileMode.Create))
            ' Keywords must be added before Open, since once the document is open iTextSharp
            ' accepts only content elements.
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
                ' The matrix maps a point (x, y) of the imported page to (a·x + c·y + e, b·x + d·y
                ' + f). At 90 degrees that is (y, H − x), with H the rotated height, so the page
                ' origin lands at (0, H). At 270 it is (W + 60 − y, x − 30). Any other rotation is
                ' copied unchanged.
                If rotation = 90 Then
                    contenido.AddTemplate(page, 0, -1, 1, 0, 0, reader.GetPageSizeWithRotation(i).Height)
                ElseIf rotation = 270 Then
                    contenido.AddTemplate(page, 0, 1, -1, 0, reader.GetPageSizeWithRotation(i).Width + 60, -30)
                Else
                    contenido.AddTemplate(page, 1, 0, 0, 1, 0, 0)
                End If

                ' One outline entry per page, titled "grup" plus the page number, for example
                ' "grup3"; a failure here is swallowed so it never stops the page copy.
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
            ' Overwrite is True, so the source is replaced; a failed delete of the temp file is
            ' ignored because the result is already in place.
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

        ' Forwards to the overload with a Boolean in fourth place, passing False there and the
        ' rest unchanged.
        Return firmarYEncriptarPDF(rutaPDF, rutaCertificado, Password, False, passwordEncriptacionPropietario, passwordEncriptacionUsuario, PDFstream)

    End Function

    ''' <summary>
    ''' Makes ruta a full path and returns 0, or replaces it with a fresh temp .pdf name and returns
    ''' 1 when its folder does not exist. A path with a drive ("C:\" or "C:/") is kept as given.
    ''' </summary>
    Private Function ResolverRuta(ByRef ruta As String) As Integer
        If Not (ruta.Contains(":\") Or ruta.Contains(":/")) Then
            If (Not (ruta.StartsWith("\") Or ruta.StartsWith("/"))) Or (ruta.StartsWith(".\") Or ruta.StartsWith("./") Or ruta.StartsWith("..\") Or ruta.StartsWith("../")) Then
                ruta = Path.Combine(My.Application.Info.DirectoryPath, ruta)
            Else
                ' A path starting with a separator is appended as text, because Path.Combine would
                ' return such a rooted path unchanged. With folder D:\App, "\out\a.pdf" becomes
                ' "D:\App\out\a.pdf", the same place that "out\a.pdf" reaches through
                ' Path.Combine.
                ruta = My.Application.Info.DirectoryPath + ruta
            End If
        End If
        If (Not Directory.Exists(Path.GetDirectoryName(ruta))) Then
            ' GetTempFileName creates an empty file; only its name is reused here, with .pdf as
            ' the extension.
            ruta = Path.Combine(Path.GetTempPath(), Path.GetFileNameWithoutExtension(Path.GetTempFileName()) + ".pdf")
            Return 1
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Writes each image that ExtractImages can read as one page of a multi-page TIFF. ArchivoTiff
    ''' is ByRef because it may be rewritten. Codes: 10 when validado is False, 4 for a missing PDF,
    ''' 7 when images cannot be read, 500 when the TIFF cannot be created, 0 on success.
    ''' </summary>
    Public Function ExtraerImagnes(ByVal fuentePdf As String, ByRef ArchivoTiff As String) As Integer
        If Not validado Then
            m_UltimaExcepcion = Excepciones(10)
            Return 10
        End If
        If Not File.Exists(fuentePdf) Then

            m_UltimaExcepcion = Excepciones(4)
            Return 4
        End If
        ' Only a path whose folder is missing is changed. A relative one is resolved against the
        ' startup folder as in ResolverRuta, and one with a drive is swapped for a random .tif
        ' name in the temp folder.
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
            ' The flags create a new file, open it writable and keep pages in memory; nothing is
            ' written until the multi-bitmap is closed.
            Dim multibitmap As FIMULTIBITMAP = FreeImage.OpenMultiBitmap(FREE_IMAGE_FORMAT.FIF_TIFF, ArchivoTiff, True, False, True)
            If Not multibitmap.IsNull Then
                For Each img As System.Drawing.Image In coleccionImagenes
                    ' Each image is copied into a FreeImage bitmap, appended and then unloaded, so
                    ' only the multi-bitmap keeps page data; an image that fails to convert is
                    ' skipped.
                    Dim fiBitmap As FIBITMAP = FreeImage.CreateFromBitmap(img)
                    If Not fiBitmap.IsNull Then
                        FreeImage.AppendPage(multibitmap, fiBitmap)
                        FreeImage.UnloadEx(fiBitmap)
                    End If
                Next
                FreeImage.CloseMultiBitmapEx(multibitmap)
            Else
                m_UltimaExcepcion = "No se ha podido crear el fichero " & ArchivoTiff
                Return 500
            End If
        Else
            ' No se han podido leer las imágenes del PDF
            m_UltimaExcepcion = Excepciones(7)
            Return 7
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Scans every object in the cross-reference table rather than page by page, so images that no
    ''' page uses are found too. Returns the images it could decode, or Nothing after showing the
    ''' error in a message box.
    ''' </summary>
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
                        ' Raw bytes keep the stream's filters applied, so only streams stored in a
                        ' format GDI+ reads, such as JPEG data under DCTDecode, become images.
                        ' FromStream throws for the rest, and the Catch skips them.
                        Dim bytes As Byte() = iTextSharp.text.pdf.PdfReader.GetStreamBytesRaw(DirectCast(oPdfStream, iTextSharp.text.pdf.PRStream))

                        If bytes IsNot Nothing Then
                            Try
                                ' The stream stays open: the image reads from it for as long as it lives.
                                Dim ms As New MemoryStream(bytes)
                                ms.Position = 0
                                Dim img As System.Drawing.Image = System.Drawing.Image.FromStream(ms)

                                ColeccionImagenes.Add(img)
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
