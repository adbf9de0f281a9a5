' Converts a scanned image file, either a multipage TIFF or a single image that FreeImage can
' load, into a PDF/A-1b document with one PDF page per image page. Each page is sized from the
' image's pixel size and resolution, and the picture is drawn to fill that page. The text
' overloads also spread recognised text, given directly or read from a .txt file, over the pages
' as a visible paragraph. The CSV variants first store a certificate-based value in the shared
' oMetaDatos, then call a converter with the metadata flag set, so that value reaches the PDF Info
' dictionary. The Boolean versions report failure as False; the Integer versions return a code
' that indexes Excepciones, and both leave detail in m_UltimaExcepcion.
Imports iTextSharp.text
Imports FreeImageAPI
Imports iTextSharp.text.xml.xmp
Imports iTextSharp.text.pdf
Imports System.IO.Directory
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class PdfNet

#Region "No hay texto."

    ''' <summary>
    ''' Convierte el TIFF a PDF/A pero sin añadirle los textos en los que se ha reconocido cada página <para/>
    ''' Devuelve TRUE si se ha realizado correctamente y FALSE en caso contrario
    ''' </summary>
    ''' <remarks>[Incluye .Close()]</remarks>
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Function convertirPDFA(ByVal rutaTiff As String, Optional ByVal agnadirMetadatos As Boolean = False) As Boolean
        ' No work is done until validado is set; the caller gets False, and the message is taken
        ' from Excepciones(10).
        If Not validado Then
            m_UltimaExcepcion = Excepciones(10)
            Return False
        Else
            ' bHuboError collects failures from the main body and from the cleanup in Finally, so
            ' a failed Close also makes the result False.
            Dim bHuboError As Boolean = False
            ' img stays a null handle for non-TIFF input; later tests on img.IsNull use this to
            ' choose the page count and how each page is released.
            Dim img As FIMULTIBITMAP
            Dim bmf As FIBITMAP
            Dim doc As Document = Nothing

            Try


                ' Contains("tif") accepts both .tif and .tiff in any letter case. The multipage
                ' bitmap is opened read-only: not created new, read only, with the cache kept in
                ' memory.
                If Path.GetExtension(rutaTiff).ToLower.Contains("tif") Then
                    'Si es un tiff (o tif, que también es soportado)
                    img = FreeImage.OpenMultiBitmap(
                                FreeImage.GetFIFFromFilename(rutaTiff), rutaTiff, False, True, True, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                    If Not img.IsNull Then
                        If FreeImage.GetPageCount(img) > 0 Then
                            ' Only page 0 is locked here, so the first page can size the document;
                            ' the other pages are locked inside the page loop.
                            bmf = FreeImage.LockPage(img, 0)
                        End If
                    End If
                Else
                    bmf = FreeImage.LoadEx(rutaTiff)
                End If
                ' If no bitmap was obtained (an unreadable file, or a TIFF with zero pages), no
                ' PDF is created.
                If Not bmf.IsNull Then

                    ' Page size in points is 72 * pixels / dpi. For example, 2480 x 3508 pixels at
                    ' 300 dpi gives 595.2 x 841.92 points, which is A4.
                    Dim rect As Rectangle = New Rectangle((72 * FreeImage.GetWidth(bmf)) / FreeImage.GetResolutionX(bmf),
                                                          (72 * FreeImage.GetHeight(bmf)) / FreeImage.GetResolutionY(bmf))
                    ' The output goes beside the source with the same name and a .pdf extension,
                    ' so scan.tif becomes scan.pdf. FileMode.Create overwrites any existing file.
                    Dim rutaSalida As String = Path.Combine(IO.Path.GetDirectoryName(rutaTiff),
                                                               Path.GetFileNameWithoutExtension(rutaTiff) & ".pdf")
                    doc = New Document(rect)

                    ' The writer takes the FileStream; doc.Close in Finally ends the PDF and
                    ' closes that stream with it.
                    Dim writer As PdfWriter = PdfWriter.GetInstance(doc, New FileStream(rutaSalida,
                                                                                       FileMode.Create, FileAccess.Write))
                    writer.PDFXConformance = PdfWriter.PDFA1B

                    '1. Primero le digo de cuantas paginas se compone la imagen.
                    Dim countOption As Integer = 1
                    If Not img.IsNull Then
                        countOption = FreeImage.GetPageCount(img)
                    End If

                    ' The document must be open before the XMP metadata, Info entries and page
                    ' content below are written.
                    doc.Open()
                    writer.CreateXmpMetadata()

                    'METADATOS
                    If oMetaDatos.bYaInicializado Then
                        ' Metadata is copied only when the caller asks for it and oMetaDatos is
                        ' initialised. Each Hashtable key becomes a PdfName in the Info
                        ' dictionary, and its value is stored as a string.
                        If agnadirMetadatos Then
                            Dim h As Hashtable = oMetaDatos.ObtenerInfo
                            If Not h Is Nothing Then
                                For Each de As DictionaryEntry In h
                                    writer.Info.Put(New PdfName(de.Key.ToString), New PdfString(de.Value.ToString))
                                Next
                            End If
                        End If
                    End If

                    'PDF/A
                    Dim outputIntent As PdfDictionary = New PdfDictionary(PdfName.OUTPUTINTENT)
                    ' The output intent declares sRGB as the colour space, and /S /GTS_PDFA1 marks
                    ' it as the PDF/A intent.
                    outputIntent.Put(PdfName.OUTPUTCONDITIONIDENTIFIER, New PdfString("sRGB IEC61966-2.1"))
                    outputIntent.Put(PdfName.INFO, New PdfString("sRGB IEC61966-2.1"))
                    outputIntent.Put(PdfName.S, PdfName.GTS_PDFA1)
                    Dim systemFolder = System.Environment.GetFolderPath(Environment.SpecialFolder.System)
                    Dim iccPath = systemFolder & "\spool\drivers\color\sRGB Color Space Profile.icm"
                    ' The profile is read from the Windows colour directory under the system
                    ' folder. If the file is missing, the read throws and the method ends in Catch
                    ' with False.
                    Dim icc As ICC_Profile = ICC_Profile.GetInstance(iccPath)
                    Dim imgicc As PdfICCBased = New PdfICCBased(icc)
                    imgicc.Remove(PdfName.ALTERNATE)
                    ' The profile stream is written to the body as an indirect object, because
                    ' DestOutputProfile must refer to a stream.
                    Dim iccRef As PdfIndirectReference = writer.AddToBody(imgicc).IndirectReference
                    outputIntent.Put(PdfName.DESTOUTPUTPROFILE, iccRef)
                    writer.ExtraCatalog.Put(PdfName.OUTPUTINTENTS, New PdfArray(outputIntent))
                    'fin PDF/A

                    Dim x_cb As iTextSharp.text.pdf.PdfContentByte = writer.DirectContent


                    ' Iteration 0 uses the bitmap locked before the loop; each later iteration
                    ' locks its own page.
                    For n As Integer = 0 To countOption - 1


                        '2. Si el multibitmap tiene mas de una pagina, a partir de la segunda tengo que indicarle el el tamaño 
                        'del documento (PdfWriter) una nueva pagina.
                        If n > 0 Then
                            ' SetPageSize is called before NewPage so the new page takes this
                            ' page's dimensions. A page that fails to lock adds no PDF page.
                            bmf = FreeImage.LockPage(img, n)
                            If Not bmf.IsNull Then
                                doc.SetPageSize(New Rectangle((72 * FreeImage.GetWidth(bmf)) / FreeImage.GetResolutionX(bmf),
                                                              (72 * FreeImage.GetHeight(bmf)) / FreeImage.GetResolutionY(bmf)))
                                doc.NewPage()
                            End If

                        End If


                        '3. Ahora establezco la imagen (prepara la imagen).
                        If Not bmf.IsNull Then
                            Dim iDpiImagen As Integer = FreeImage.GetResolutionX(bmf)

                            ' The page is re-encoded into a FreeImage memory stream in the format
                            ' family of the source extension; any extension not listed falls back
                            ' to BMP.
                            Dim upsMemoryStream As UInteger = FreeImage.OpenMemory(IntPtr.Zero, 0)
                            If Path.GetExtension(rutaTiff).ToLower.Contains("tif") Then
                                FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_TIFF, bmf, upsMemoryStream, 0)
                            ElseIf Path.GetExtension(rutaTiff).ToLower = ".jpg" OrElse Path.GetExtension(rutaTiff).ToLower = ".jpeg" Then
                                FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_JPEG, bmf, upsMemoryStream, 0)
                            ElseIf Path.GetExtension(rutaTiff).ToLower = ".png" Then
                                FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_PNG, bmf, upsMemoryStream, 0)
                            Else
                                FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_BMP, bmf, upsMemoryStream, 0)
                            End If

                            Dim ptrData As IntPtr = IntPtr.Zero
                            Dim length As Integer = 0
                            FreeImage.AcquireMemory(upsMemoryStream, ptrData, length)
                            ' When the chosen encoder wrote nothing, the page is saved again as
                            ' BMP and the buffer is fetched again.
                            If length = 0 Then
                                FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_BMP, bmf, upsMemoryStream, 0)
                                ptrData = IntPtr.Zero
                                length = 0
                                FreeImage.AcquireMemory(upsMemoryStream, ptrData, length)
                            End If
                            ' A VB array bound is an upper index, so bImg has length+1 elements,
                            ' and the copy fills the first length of them.
                            Dim bImg(length) As Byte
                            Marshal.Copy(ptrData, bImg, 0, length)
                            FreeImage.CloseMemory(upsMemoryStream)
                            ' Image.GetInstance identifies the format from the bytes themselves,
                            ' so the encoder choice above sets how the picture is stored in the
                            ' PDF.
                            Dim img_pdf As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(bImg)
                            ' Scaling by 72/dpi makes the image fill the page exactly; 300 dpi
                            ' gives 24%. Each axis is scaled by its own resolution.
                            img_pdf.ScalePercent(72 / iDpiImagen * 100, 72 / FreeImage.GetResolutionY(bmf) * 100)
                            ' Origin 0,0 is the bottom-left corner, so with the per-axis scaling
                            ' the image covers the whole page. The True argument embeds it as an
                            ' inline image.
                            img_pdf.SetAbsolutePosition(0, 0)
                            x_cb.AddImage(img_pdf, True)

                            ' A single bitmap is unloaded. A TIFF page is unlocked with False, so
                            ' nothing is written back to the read-only file.
                            If img.IsNull Then
                                FreeImage.Unload(bmf)
                            Else
                                FreeImage.UnlockPage(img, bmf, False)
                            End If

                        End If
                    Next

                    If Not img.IsNull Then
                        FreeImage.CloseMultiBitmap(img, 0)
                    Else
                    End If

                Else
                    ' Returning here still runs Finally; doc is Nothing, so nothing is closed, and
                    ' m_UltimaExcepcion keeps whatever it held before.
                    Return False
                End If
            Catch ex As Exception
                ' ToString keeps the stack trace, unlike the Integer overload, which stores only
                ' the message.
                m_UltimaExcepcion = ex.ToString
                bHuboError = True
            Finally

                Try
                    Try
                        ' If Close fails after an earlier error, its text is appended so both are
                        ' kept; otherwise it becomes the error on its own.
                        If doc IsNot Nothing Then
                            doc.Close()
                        End If

                    Catch ex As Exception
                        If bHuboError Then
                            m_UltimaExcepcion = m_UltimaExcepcion & vbCrLf & "Puede que que document.Close() no se haya ejecutado correctamente. Excepcion: " & ex.ToString
                        Else
                            m_UltimaExcepcion = "Puede que que document.Close() no se haya ejecutado correctamente. Excepcion: " & ex.ToString
                            bHuboError = True
                        End If
                    End Try
                    ' The outer Try guards these garbage-collector calls, and a failure there is
                    ' recorded with the same append-or-replace rule.
                    System.GC.Collect()
                    System.GC.WaitForPendingFinalizers()
                Catch ex As Exception
                    If bHuboError Then
                        m_UltimaExcepcion = m_UltimaExcepcion & vbCrLf & "Puede que que FileStream.Close() no se haya ejecutado correctamente. Excepcion: " & ex.ToString
                    Else
                        m_UltimaExcepcion = ex.ToString
                        bHuboError = True
                    End If
                End Try
            End Try


            If bHuboError Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    
    ''' <summary>
    ''' Computes a hash from the certificate, password and document, and stores it in the shared
    ''' oMetaDatos under C_TituloMetadatoCSV, where a converter called with agnadirMetadatos picks
    ''' it up. An empty or Nothing hash stores nothing and gives False.
    ''' </summary>
    Private Function annadirMetadatoCSV(rutaDocumento As String, rutaCertificado As String, password As String) As Boolean
        Dim valorCSV As String = String.Empty
        ' A value from an earlier call is dropped first, so it never stands for this document.
        oMetaDatos.EliminarMetaDato(C_TituloMetadatoCSV)
        valorCSV = obtenerHashDocumentoYCertificado(rutaCertificado, password, rutaDocumento)
        If Not String.IsNullOrEmpty(valorCSV) Then
            oMetaDatos.AnnadirMetaDato(C_TituloMetadatoCSV, valorCSV)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Convierte el TIFF a PDF/A pero sin añadirle los textos en los que se ha reconocido cada página <para/>
    ''' Devuelve TRUE si se ha realizado correctamente y FALSE en caso contrario
    ''' </summary>
    ''' <remarks>[Incluye .Close()] 
    ''' Esta funcion agnade el valor CSV de manera automatica al PDF</remarks>
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Function convertirPDFAconCSVYMetadatos(ByVal rutaTiff As String, rutaCertificado As String, password As String) As Boolean
        ' Without a CSV value, for example with a wrong certificate password, nothing is converted.
        If Not annadirMetadatoCSV(rutaTiff, rutaCertificado, password) Then Return False
        ' Passing True makes the converter copy oMetaDatos, now holding the CSV value, into the
        ' PDF Info dictionary.
        Return convertirPDFA(rutaTiff, True)
    End Function

#End Region
#Region "Hay texto."


    ''' <summary>
    ''' Convierte el TIFF a PDF/A y le añade el texto en el que se han reconocido las letras de las páginas de la imagen.
    ''' Devuelve 0 si todo ha ido correctamente y un valor distinto si hay algún error. El detalle de la excepción se 
    ''' almacena en m_UltimaExcepcion y los valores de error se pueden consultar en el array Excepciones </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Function ConvertirPDFA(ByVal imagentif As String, ByVal texto As String,
                                  ByRef rutaPDF As String, Optional ByVal agnadirMetadatos As Boolean = False) As Integer


        ' Passing Nothing as the keyword text means the main overload adds no keywords to the
        ' document.
        Return ConvertirPDFA(imagentif, texto, Nothing, rutaPDF, agnadirMetadatos)
    End Function

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Function convertirPDFAconCSVYMetadatos(ByVal rutaTiff As String, ByVal texto As String,
                                  ByRef rutaPDF As String, rutaCertificado As String, password As String) As Integer
        ' A missing CSV value stops the call before any conversion and returns code 4 with its
        ' Excepciones text.
        If Not annadirMetadatoCSV(rutaTiff, rutaCertificado, password) Then
            m_UltimaExcepcion = Excepciones(4)
            Return 4
        End If
        Return ConvertirPDFA(rutaTiff, texto, rutaPDF, True)
    End Function

    <System.Runtime.InteropServices.ComVisible(True)>
    Public Function ConvertirPDFA(ByVal imagentif As String, ByVal texto As String, ByVal InTextoClave As String,
                                  ByRef rutaPDF As String, Optional ByVal agnadirMetadatos As Boolean = False) As Integer

        If Not validado Then
            m_UltimaExcepcion = Excepciones(10)
            Return 10
        Else
            ' 0 means success, 3 means no bitmap could be loaded, 500 means an exception whose
            ' message is kept, and 10 means the library is not validated; any other value is
            ' whatever ResolverRuta returned.
            Dim H_Error As Integer = 0 'Si no hay error es 0.

            Dim img As FIMULTIBITMAP
            Dim bmf As FIBITMAP
            Dim doc As Document = Nothing
            Dim sTexto As String = Nothing

            ' Conversion continues whatever ResolverRuta returns. Its value is returned unless it
            ' is later replaced by 3 or 500, and rutaPDF is then used as the output path.
            H_Error = ResolverRuta(rutaPDF)

            Try
                If Path.GetExtension(imagentif).ToLower.Contains("tif") Then
                    'Si es un tiff (o tif, que también es soportado)
                    img = FreeImage.OpenMultiBitmap(
                                FreeImage.GetFIFFromFilename(imagentif), imagentif, False, True, True, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                    If Not img.IsNull Then
                        If FreeImage.GetPageCount(img) > 0 Then
                            bmf = FreeImage.LockPage(img, 0)
                        End If
                    End If
                Else
                    bmf = FreeImage.LoadEx(imagentif)
                End If

                If Not bmf.IsNull Then
                    Dim iPagImagen As Integer = 1
                    If Not img.IsNull Then
                        iPagImagen = FreeImage.GetPageCount(img)
                    End If

                    Dim rect As Rectangle = New Rectangle(
                                    (72 * FreeImage.GetWidth(bmf)) / FreeImage.GetResolutionX(bmf),
                                    (72 * FreeImage.GetHeight(bmf)) / FreeImage.GetResolutionY(bmf))
                    doc = New Document(rect)

                    Dim writer As PdfWriter
                    ' The PDF is written to rutaPDF and replaces any existing file there.
                    writer = PdfWriter.GetInstance(doc, New FileStream(rutaPDF, FileMode.Create, FileAccess.Write))

                    writer.PDFXConformance = PdfWriter.PDFA1B

                    ' texto is read as a file only when it ends in lowercase ".txt" and the file
                    ' exists; otherwise it is the text itself. A texto of Nothing throws at
                    ' EndsWith and ends as code 500.
                    If texto.EndsWith(".txt") AndAlso File.Exists(texto) Then
                        Dim fsTexto As Stream = New FileStream(texto, FileMode.Open)
                        ' The buffer is one byte longer than the file, for the same upper-bound
                        ' reason as the image buffers.
                        Dim bTexto(CInt(fsTexto.Length)) As Byte
                        Try
                            fsTexto.Read(bTexto, 0, bTexto.Length)
                            If bTexto.Length > 0 Then
                                ' The file is decoded in the system default encoding.
                                sTexto = System.Text.Encoding.Default.GetString(bTexto)
                            End If
                        Finally
                            fsTexto.Close()
                        End Try
                    Else
                        sTexto = texto
                    End If

                    ' The keywords become part of the final text line, so they end up in the last
                    ' page's text.
                    If Not String.IsNullOrEmpty(m_PalabrasClave) Then
                        sTexto = sTexto & " " & m_PalabrasClave
                    End If

                    doc.Open()
                    writer.CreateXmpMetadata()

                    ' Keywords are set only when InTextoClave is supplied.
                    If InTextoClave IsNot Nothing Then
                        doc.AddKeywords(InTextoClave)
                    End If

                    'METADATOS
                    If oMetaDatos.bYaInicializado Then
                        If agnadirMetadatos Then
                            Dim h As Hashtable = oMetaDatos.ObtenerInfo
                            If Not h Is Nothing Then
                                For Each de As DictionaryEntry In h
                                    writer.Info.Put(New PdfName(de.Key.ToString), New PdfString(de.Value.ToString))
                                Next
                            End If
                        End If
                    End If

                    'PDF/A
                    Dim outputIntent As PdfDictionary = New PdfDictionary(PdfName.OUTPUTINTENT)
                    outputIntent.Put(PdfName.OUTPUTCONDITIONIDENTIFIER, New PdfString("sRGB IEC61966-2.1"))
                    outputIntent.Put(PdfName.INFO, New PdfString("sRGB IEC61966-2.1"))
                    outputIntent.Put(PdfName.S, PdfName.GTS_PDFA1)
                    Dim systemFolder = System.Environment.GetFolderPath(Environment.SpecialFolder.System)
                    Dim icc As ICC_Profile = ICC_Profile.GetInstance(Path.Combine(systemFolder,
                                        "spool\drivers\color\sRGB Color Space Profile.icm"))
                    Dim imgicc As PdfICCBased = New PdfICCBased(icc)
                    imgicc.Remove(PdfName.ALTERNATE)
                    Dim iccRef As PdfIndirectReference = writer.AddToBody(imgicc).IndirectReference
                    outputIntent.Put(PdfName.DESTOUTPUTPROFILE, iccRef)
                    writer.ExtraCatalog.Put(PdfName.OUTPUTINTENTS, New PdfArray(outputIntent))

                    ' Splitting on CR alone leaves the LF of a CRLF pair at the start of the next
                    ' piece; the Trim below removes it.
                    Dim arrTextoEscribir() As String = sTexto.Split(Chr(13))
                    Dim icnt_writingLines As Integer = 0
                    Dim iCntArr As Integer = 0
                    Dim iDiv As Integer
                    Dim sep As String

                    ' iDiv is the number of text lines per page, scaled by page height. An A4 page
                    ' of 841.92 points gives CInt(60 * 841.92 / 822.24) = 61.
                    iDiv = CInt(60 * (72 * FreeImage.GetHeight(bmf) / FreeImage.GetResolutionY(bmf)) / 822.24)        '822.24 es el aproximado a imagen A4 más parte superior e inferior de 10 mm.

                    ' With too many raw lines for the pages, a denser mode is used: for A4, 92
                    ' lines per page, joined by "---" instead of line breaks. For example, 150
                    ' lines on 1 page gives Int(150/61) = 2 > 1, so the denser mode applies.
                    If Int(arrTextoEscribir.Length / iDiv) > iPagImagen Then
                        iDiv = CInt(90 * (72 * FreeImage.GetHeight(bmf) / FreeImage.GetResolutionY(bmf)) / 822.24)
                        sep = "---"
                    Else
                        sep = vbCrLf
                    End If

                    ' Each element of arrTextoLinea holds the text for one image page, starting
                    ' with page 0.
                    Dim arrTextoLinea(0) As String
                    For Each linea As String In arrTextoEscribir
                        linea = quitarBasura(linea).Trim
                        ' Lines that are blank after cleaning are dropped and do not count toward
                        ' iDiv.
                        If Not String.IsNullOrEmpty(linea) Then
                            arrTextoLinea(iCntArr) = arrTextoLinea(iCntArr) & linea & sep
                            icnt_writingLines += 1
                        End If
                        If iPagImagen > 1 Then
                            If iCntArr < iPagImagen - 1 Then
                                If icnt_writingLines > 0 Then
                                    ' Because the new bucket is Nothing, a run of blank lines
                                    ' cannot move on again while the counter stays at the same
                                    ' multiple of iDiv.
                                    If Not arrTextoLinea(iCntArr) Is Nothing Then
                                        If icnt_writingLines Mod iDiv = 0 Then
                                            iCntArr += 1
                                            ReDim Preserve arrTextoLinea(iCntArr)
                                        End If
                                    End If
                                End If
                                ''icnt_writingLines = 0 ; dejamos de ponerle un 0 al contador icnt_writingLines para que siga contando
                                ''porque en algún PDF de prueba la última página no pasa la prueba del icnt_writingLines Mod iDiv = 0
                            End If
                        End If
                    Next

                    Dim sFontWindowsFolderPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.System)
                    Dim sRutaFuente As String = Path.Combine(sFontWindowsFolderPath, "..\Fonts\arial.ttf")
                    ' Arial is loaded from the Fonts folder beside the system folder, with Cp1252
                    ' encoding, and embedded, since PDF/A needs embedded fonts. If the font file
                    ' is missing, the call ends with code 500.
                    Dim bfArial As BaseFont = BaseFont.CreateFont(sRutaFuente, "Cp1252", True)
                    Dim f As iTextSharp.text.Font = New iTextSharp.text.Font(bfArial, 8, Font.NORMAL)

                    Dim x_cb As iTextSharp.text.pdf.PdfContentByte = writer.DirectContent


                    For n As Integer = 0 To iPagImagen - 1


                        If n > 0 Then
                            'si el multipaginado es mayor que 1 es que tiene más de una pagina por tanto necesito 
                            'cargarla para que genere los datos pertinentes 
                            bmf = FreeImage.LockPage(img, n)
                            If Not bmf.IsNull Then
                                doc.SetPageSize(New Rectangle(
                                    (72 * FreeImage.GetWidth(bmf)) / FreeImage.GetResolutionX(bmf),
                                    (72 * FreeImage.GetHeight(bmf)) / FreeImage.GetResolutionY(bmf)))

                                doc.NewPage()
                            End If

                        End If

                        If Not bmf.IsNull Then
                            Dim iDpiImagen As Integer = FreeImage.GetResolutionX(bmf)

                            Dim upsMemoryStream As UInteger = FreeImage.OpenMemory(IntPtr.Zero, 0)
                            If Path.GetExtension(imagentif).ToLower.Contains("tif") Then
                                FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_TIFF, bmf, upsMemoryStream, 0)
                            ElseIf Path.GetExtension(imagentif).ToLower = ".jpg" OrElse Path.GetExtension(imagentif).ToLower = ".jpeg" Then
                                FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_JPEG, bmf, upsMemoryStream, 0)
                            ElseIf Path.GetExtension(imagentif).ToLower = ".png" Then
                                FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_PNG, bmf, upsMemoryStream, 0)
                            Else
                                FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_BMP, bmf, upsMemoryStream, 0)
                            End If

                            Dim ptrImagen As IntPtr = IntPtr.Zero
                            Dim iLengthPtr As Integer = 0
                            FreeImage.AcquireMemory(upsMemoryStream, ptrImagen, iLengthPtr)
                            If iLengthPtr = 0 Then
                                FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_BMP, bmf, upsMemoryStream, 0)
                                ptrImagen = IntPtr.Zero 'Necesario.
                                iLengthPtr = 0
                                FreeImage.AcquireMemory(upsMemoryStream, ptrImagen, iLengthPtr)
                            End If

                            ' iLengthPtr + 1 elements, of which the copy fills the first
                            ' iLengthPtr.
                            Dim bImagen((iLengthPtr)) As Byte
                            Dim sSrc As MemoryStream

                            Marshal.Copy(ptrImagen, bImagen, 0, iLengthPtr)
                            sSrc = New MemoryStream(bImagen)
                            FreeImage.CloseMemory(upsMemoryStream)
                            Dim imgPfd As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(sSrc.ToArray())
                            sSrc.Close()

                            imgPfd.ScalePercent(72 / iDpiImagen * 100, 72 / FreeImage.GetResolutionY(bmf) * 100)
                            imgPfd.SetAbsolutePosition(0, 0)
                            x_cb.AddImage(imgPfd, True)
                            ' The recognised text is added as an 8-point paragraph after the page
                            ' image. Pages beyond the last bucket, which happens with short text,
                            ' get no text.
                            If n < arrTextoLinea.Length Then
                                doc.Add(New Paragraph(arrTextoLinea(n), f))
                            End If


                            If img.IsNull Then
                                FreeImage.Unload(bmf)
                            Else
                                FreeImage.UnlockPage(img, bmf, False)
                            End If

                        End If
                    Next

                    If Not img.IsNull Then
                        FreeImage.CloseMultiBitmap(img, 0)
                    Else
                    End If

                Else
                    H_Error = 3
                End If

            Catch ex As Exception
                ' Only the message is kept here, and the code 500 stops it from being replaced by
                ' an Excepciones text at the end.
                m_UltimaExcepcion = ex.Message
                H_Error = 500
            Finally
                Try
                    If doc IsNot Nothing Then
                        doc.Close()
                    End If

                    ' A failure during Close or these collector calls also yields 500, replacing
                    ' any earlier code and message.
                    System.GC.Collect()
                    System.GC.WaitForPendingFinalizers()
                Catch ex As Exception
                    m_UltimaExcepcion = ex.Message
                    H_Error = 500
                End Try
            End Try

            ' For every code except 500, including 0 on success, m_UltimaExcepcion is replaced by
            ' the matching Excepciones entry.
            If H_Error <> 500 Then
                m_UltimaExcepcion = Excepciones(H_Error)
            End If
            Return H_Error
        End If
    End Function

   
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Function convertirPDFAconCSVYMetadatos(ByVal imagentif As String, ByVal texto As String, ByVal InTextoClave As String,
                                  ByRef rutaPDF As String, rutaCertificado As String, password As String) As Integer
        ' As in the other CSV overloads, a failed CSV value returns 4 before any file is touched.
        If Not annadirMetadatoCSV(imagentif, rutaCertificado, password) Then
            m_UltimaExcepcion = Excepciones(4)
            Return 4
        End If
        ' The True flag makes the stored CSV value reach the Info dictionary, together with the
        ' keyword text.
        Return ConvertirPDFA(imagentif, texto, InTextoClave, rutaPDF, True)

    End Function

#End Region

End Class
