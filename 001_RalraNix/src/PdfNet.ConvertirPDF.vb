Imports System.Collections.Generic
Imports System.Drawing.Imaging
Imports System.Text
Imports FreeImageAPI
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Security.Cryptography
Imports System.Security
Imports System.IO
Imports System.Runtime.InteropServices
Imports System

Partial Public Class PdfNet
#Region "ConverToPDF/A"

    ''' <summary>
    ''' Convierte imagenes y/o ficheros de texto a un unico fichero pdf/a (datos y metadatos embebidos) 
    ''' </summary>
    ''' <param name="ObjVarios">Array de ficheros de imagenes TIFF, BMP o JPG  o ficheros de texto TXT; o textos literales dentro de un array de objetos (Object[ruta con nombre fichero texto 1,
    ''' ruta con nombre fichero imagen 1,ruta con nombre fichero imagen 2,ruta con nombre fichero texto2,...,texto plano es cadenas literales]</param>
    ''' <param name="rutaPDF">Ruta completa al fichero pdf</param>
    ''' <param name="agnadirMetadatos">Cada vez que se llame a esta funcion, los metadatos proporcionados por Establecer_MetaDatos se reinician. Para no perderlos y conservarlos de cara a conversiones posteriores, pasamos el parametro a true, para conservar y tener en cuenta
    ''' los metadatos establecidos de antemano. Si el PDF resultante no tienen metadatos o solo tiene los predeterminados y se usa convertirPDFA() con el parametro a true, en el PDF resultante se conservaran los metadatos establecidos de antes.</param>
    ''' <returns>
    '''  0: Correcto
    '''  2: Error en el procesado de imagen
    '''  3: Error en la apertura de imagen
    '''  4: Error en el guardado del fichero PDF. El fichero ya esta abierto en otra aplicacion
    '''  5: Error en el guardado del fichero PDF.
    '''  7: Error imagen posiblemente danada
    '''  8: Error al crear directorio
    '''  9: Error al copiar/mover fichero
    ''' 10: No se ha validado el certificado. No se ha iniciado con validar()
    ''' </returns>
    ''' <remarks></remarks>
    <ComVisible(True)> Public Function convertirPDFA(ObjVarios() As String, ByRef rutaPDF As String, Optional agnadirMetadatos As Boolean = False) As Integer
        If (Not validado) Then
            m_UltimaExcepcion = Excepciones(10)
            Return 10
        End If
        Dim valorRetorno As Integer = 0
        ' The code from ResolverRuta only seeds the return value. The file is opened whatever it
        ' returns, and a later failure overwrites it with 2.
        valorRetorno = ResolverRuta(rutaPDF)
        Dim doc As Document = New Document(PageSize.A4, 50, 50, 50, 50)
        ' FileMode.Create truncates any existing file at rutaPDF.
        Dim writer As PdfWriter = PdfWriter.GetInstance(doc, New FileStream(rutaPDF, FileMode.Create, FileAccess.Write))
        ' Conformance must be set before doc.Open, because iTextSharp refuses to change it on an
        ' open document.
        writer.PDFXConformance = PdfWriter.PDFA1B
        doc.Open()
        ' NOTE: Marcamos el documento como conforme a PDF/A totalmente
        writer.CreateXmpMetadata()
        ' Stored metadata is copied into Info only when it has been initialized and the caller
        ' asked to keep it.
        If oMetaDatos.bYaInicializado Then
            If agnadirMetadatos Then
                Dim ht As System.Collections.Hashtable = oMetaDatos.ObtenerInfo()
                If Not ht Is Nothing Then
                    For Each kvp As System.Collections.DictionaryEntry In ht
                        writer.Info.Put(New PdfName(kvp.Key.ToString()), New PdfString(kvp.Value.ToString()))
                    Next
                End If
            End If
        End If

        ' NOTE: Establecemos el intent de salida
        Dim ps As PdfDictionary = New PdfDictionary(PdfName.OUTPUTINTENT)
        ps.Put(PdfName.OUTPUTCONDITIONIDENTIFIER, New PdfString("sRGB IEC61966-2.1"))
        ps.Put(PdfName.INFO, New PdfString("sRGB IEC61966-2.1"))
        ps.Put(PdfName.S, PdfName.GTS_PDFA1)
        Dim icPath As String = Environment.GetFolderPath(Environment.SpecialFolder.System) ' NOTE: system32
        Dim iccProfile As ICC_Profile = ICC_Profile.GetInstance(System.IO.Path.Combine(icPath, "spool\drivers\color\sRGB Color Space Profile.icm"))
        Dim ici As PdfICCBased = New PdfICCBased(iccProfile)
        ici.Remove(PdfName.ALTERNATE)
        ps.Put(PdfName.DESTOUTPUTPROFILE, writer.AddToBody(ici).IndirectReference)
        writer.ExtraCatalog.Put(PdfName.OUTPUTINTENTS, New PdfArray(ps))

        Dim cb As PdfContentByte = writer.DirectContent
        Try
            ' NOTE: Creamos una nueva pagina por cada objeto habra en ObjVarios[]
            For Each directorio As String In ObjVarios
                ' NOTE -- Es un fichero
                If File.Exists(directorio) Then
                    Select Case System.IO.Path.GetExtension(directorio).ToLower
                        ' NOTE: Incluimos el contenido de los ficheros de texto en el documento PDF
                        Case ".txt"
                            Dim srt As StreamReader = New StreamReader(directorio)
                            Try
                                ' Text pages go back to A4 after any image page size set earlier.
                                doc.SetPageSize(PageSize.A4)
                                doc.NewPage()
                                doc.Add(New Paragraph(srt.ReadToEnd))
                                doc.NewPage()
                            Catch exc As Exception
                                ' A failure in one input is recorded as 2 and the loop carries on.
                                ' Later successes never reset the code.
                                valorRetorno = 2
                            Finally
                                srt.Close()
                            End Try
                            ' NOTE: Incluimos las imagenes en el documento PDF
                        Case ".bmp", ".jpg", ".jpeg", ".png"
                            Dim img As System.Drawing.Bitmap = Nothing
                            Dim mmstrm As New MemoryStream()
                            Dim image As Image
                            Try
                                img = New System.Drawing.Bitmap(directorio)
                                img.Save(mmstrm, ImageFormat.Png)
                                image = iTextSharp.text.Image.GetInstance(mmstrm.ToArray())
                                ' For example, 1240 px at 150 dpi gives 72 * 1240 / 150 = 595.2
                                ' pt.
                                doc.SetPageSize(New Rectangle(72 * img.Width / img.HorizontalResolution, 72 * img.Height / img.VerticalResolution))
                                ' The current page is still empty, so NewPage gives it this size.
                                doc.NewPage()
                                ' At 150 dpi this is 48%, which draws one pixel per 0.48 pt.
                                image.ScalePercent(72 / img.HorizontalResolution * 100, 72 / img.VerticalResolution * 100)
                                image.SetAbsolutePosition(0, 0)
                                cb.AddImage(image)

                            Catch exc As Exception
                                valorRetorno = 2
                            Finally
                                If img IsNot Nothing Then img.Dispose()
                                img = Nothing
                            End Try
                            doc.NewPage()
                            ' NOTE: Incluimos las imagenes en el documento PDF
                            '       Si la imagen es multipagina (TIFF), pdf incluira todas las paginas de la imagen
                        Case ".tif", ".tiff"
                            ' A file that cannot be decoded sets 2, and the next input is taken.
                            Dim bmp As System.Drawing.Bitmap
                            Try
                                bmp = New System.Drawing.Bitmap(directorio)
                            Catch ex As Exception
                                valorRetorno = 2
                                Continue For
                            End Try
                            ' Each TIFF frame becomes one page. A frame that fails sets 2 and the
                            ' remaining frames are still processed.
                            Dim totalPage As Integer = bmp.GetFrameCount(FrameDimension.Page)
                            ' Carga de las imagenes TIFF desde archivo
                            For i As Integer = 0 To totalPage - 1
                                Try
                                    bmp.SelectActiveFrame(FrameDimension.Page, i)
                                    Dim memStream As New System.IO.MemoryStream()
                                    bmp.Save(memStream, ImageFormat.Png)
                                    Dim image As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(memStream.ToArray())
                                    memStream.Close()

                                    doc.SetPageSize(New Rectangle(72 * bmp.Width / bmp.HorizontalResolution, 72 * bmp.Height / bmp.VerticalResolution))
                                    doc.NewPage()
                                    image.ScalePercent(72 / bmp.HorizontalResolution * 100, 72 / bmp.VerticalResolution * 100)
                                    image.SetAbsolutePosition(0, 0)
                                    cb.AddImage(image)
                                Catch ex As Exception
                                    valorRetorno = 2
                                End Try
                                doc.NewPage()
                            Next
                            bmp.Dispose()
                            bmp = Nothing
                        ' An existing file with any other extension adds its path as text.
                        Case Else
                            doc.Add(New Paragraph(directorio))
                            doc.NewPage()
                    End Select
                    ' NOTE -- ES CADENA LITERAL
                Else
                    doc.Add(New Paragraph(directorio))
                    doc.NewPage()
                End If
            Next
        Finally
            ' Closing the document writes the PDF and releases the FileStream, even when the loop
            ' throws.
            doc.Close()
        End Try
        ' Si no se ha retornado antes por errores, retornamos OK
        If valorRetorno <> 500 Then m_UltimaExcepcion = Excepciones(valorRetorno)
        Return valorRetorno
    End Function

#End Region
#Region "ConverToPDF"

    ' convertirPDF(string) -> convierte un fichero TIFF en un PDF (solo imagen)
    ' ConvertirPDF(string,string,string,ref string) -> convierte un fichero TIFF (o varios) y texto en un PDF
    '										en el que el texto se incrustra dentro de los caracteres de la imagen
    ' ConvertirPDF(string,string,ref string) -> convierte un fichero TIFF (o varios) y texto en un PDF
    '										en el que el texto se incrustra dentro de los caracteres de la imagen

    ''' <summary>
    ''' Convierte una imagen (TIFF simple o multipagina, JPG, PNG o BMP) en un fichero PDF con el mismo nombre y en la misma carpeta
    ''' </summary>
    ''' <param name="rutaTiff">Ruta completa a la imagen</param>
    ''' <returns>True si la conversion es correcta; False en caso contrario</returns>
    ''' <remarks></remarks>
    <ComVisible(True)> Public Function convertirPDF(rutaTiff As String) As Boolean
        Dim hayError As Boolean
        Dim multiBitmap As FIMULTIBITMAP
        Dim bitmap As FIBITMAP
        If (Not validado) Then
            m_UltimaExcepcion = Excepciones(10)
            Return False
        End If
        hayError = False
        Dim tamanyo As Rectangle
        Dim rutaDestino As String
        Dim doc As Document = Nothing

        Try
            ' Se carga la imagen en memoria
            If Path.GetExtension(rutaTiff).ToLower().Contains("tif") Then
                ' The TIFF is opened read-only and never created, so the source file is not
                ' changed.
                multiBitmap = FreeImage.OpenMultiBitmap(FreeImage.GetFIFFromFilename(rutaTiff), rutaTiff, False, True, True, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                ' If the file opens with no pages, bitmap stays null and the method returns False
                ' without touching the last message.
                If (Not multiBitmap.IsNull) AndAlso (FreeImage.GetPageCount(multiBitmap)) > 0 Then
                    bitmap = FreeImage.LockPage(multiBitmap, 0)
                End If
            Else
                bitmap = FreeImage.LoadEx(rutaTiff)
            End If

            If Not bitmap.IsNull Then
                ' Se crea la plantilla PDF
                tamanyo = New Rectangle(72 * FreeImage.GetWidth(bitmap) / FreeImage.GetResolutionX(bitmap), 72 * FreeImage.GetHeight(bitmap) / FreeImage.GetResolutionY(bitmap))
                ' The PDF goes next to the source with the same base name. FileMode.Create
                ' overwrites any existing file.
                rutaDestino = Path.Combine(Path.GetDirectoryName(rutaTiff), Path.GetFileNameWithoutExtension(rutaTiff) & ".pdf")
                doc = New Document(tamanyo)
                Dim writer As PdfWriter = PdfWriter.GetInstance(doc, New FileStream(rutaDestino, FileMode.Create, FileAccess.Write))
                Dim numPaginas As Integer = 1
                If Not multiBitmap.IsNull Then numPaginas = FreeImage.GetPageCount(multiBitmap)
                doc.Open()
                If oMetaDatos.bYaInicializado Then writer.XmpMetadata = oMetaDatos.ObtenerStream()
                Dim cb As PdfContentByte = writer.DirectContent
                For pg As Integer = 0 To numPaginas - 1
                    ' Page 0 was already locked before the document was created. Later pages get
                    ' their own size before NewPage, so each image sits on a page sized to it.
                    If pg > 0 Then
                        bitmap = FreeImage.LockPage(multiBitmap, pg)
                        If Not bitmap.IsNull Then
                            doc.SetPageSize(New Rectangle(72 * FreeImage.GetWidth(bitmap) / FreeImage.GetResolutionX(bitmap), 72 * FreeImage.GetHeight(bitmap) / FreeImage.GetResolutionY(bitmap)))
                            doc.NewPage()
                        End If ' If (Not bitmap.IsNull)
                    End If ' If pg > 0 Then
                    If Not bitmap.IsNull Then
                        Dim imageStream As FIMEMORY
                        Dim arrayBytes() As Byte
                        Dim anchuraDpis As Integer = FreeImage.GetResolutionX(bitmap)
                        ' Guardamos la imagen en memoria en el formato de origen
                        imageStream = FreeImage.OpenMemory(IntPtr.Zero, 0)
                        If Path.GetExtension(rutaTiff).ToLower().Contains("tif") Then
                            FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_TIFF, bitmap, imageStream, 0)
                        ElseIf Path.GetExtension(rutaTiff).ToLower() = ".jpg" OrElse Path.GetExtension(rutaTiff).ToLower() = ".jpeg" Then
                            FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_JPEG, bitmap, imageStream, 0)
                        ElseIf Path.GetExtension(rutaTiff).ToLower() = ".png" Then
                            FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_PNG, bitmap, imageStream, 0)
                        Else ' Si no es ninguna de las anteriores, metemos BMP por defecto
                            FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_BMP, bitmap, imageStream, 0)
                        End If

                        ' Cargamos la imagen en un array de bytes
                        Dim mem_ptr As IntPtr = IntPtr.Zero
                        Dim longitud As Integer = 0
                        Dim iim As iTextSharp.text.Image
                        FreeImage.AcquireMemory(imageStream, mem_ptr, longitud)
                        ' If nothing was encoded in the source format, the page is encoded again
                        ' as BMP into the same memory stream.
                        If longitud = 0 Then
                            FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_BMP, bitmap, imageStream, 0)
                            mem_ptr = IntPtr.Zero
                            longitud = 0
                            FreeImage.AcquireMemory(imageStream, mem_ptr, longitud)
                        End If
                        ' This allocates longitud + 1 bytes. Marshal.Copy fills only the first
                        ' longitud, so the last byte stays zero.
                        arrayBytes = New Byte(longitud) {}
                        Marshal.Copy(mem_ptr, arrayBytes, 0, longitud)
                        ' mem_ptr points into FreeImage's own buffer, so the copy must finish
                        ' before the memory stream is closed.
                        FreeImage.CloseMemory(imageStream)
                        iim = iTextSharp.text.Image.GetInstance(arrayBytes)
                        ' Each axis is scaled by its own dpi. For example, at 300 dpi the scale
                        ' is 24%, so 2480 px becomes 595.2 pt.
                        iim.ScalePercent(72 / CSng(anchuraDpis) * 100, 72 / FreeImage.GetResolutionY(bitmap) * 100)
                        iim.SetAbsolutePosition(0, 0)
                        ' Insertamos el contenido visible en el PDF
                        cb.AddImage(iim, True)

                        ' Liberamos el bitmap
                        If multiBitmap.IsNull Then
                            FreeImage.Unload(bitmap)
                        Else
                            FreeImage.UnlockPage(multiBitmap, bitmap, False)
                        End If
                    End If ' If Not bitmap.IsNull
                Next 'Next pg
                If Not multiBitmap.IsNull Then
                    ' The multipage handle is closed only after every locked page has been
                    ' unlocked in the loop.
                    FreeImage.CloseMultiBitmap(multiBitmap, 0)
                Else
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            m_UltimaExcepcion = ex.ToString()
            hayError = True
        Finally
            Try
                Try
                    ' doc is Nothing when loading failed before the document existed. Errors on
                    ' close are appended to any message already stored.
                    If doc IsNot Nothing Then doc.Close()
                Catch exCierre As Exception
                    If hayError Then
                        m_UltimaExcepcion = m_UltimaExcepcion & vbCrLf & "Puede que que document.Close() no se haya ejecutado correctamente. Excepcion: " & exCierre.ToString()
                    Else
                        m_UltimaExcepcion = "Puede que que document.Close() no se haya ejecutado correctamente. Excepcion: " & exCierre.ToString()
                        hayError = True
                    End If
                End Try
                GC.Collect()
                GC.WaitForPendingFinalizers()
            Catch exFinal As Exception
                If hayError Then
                    m_UltimaExcepcion = m_UltimaExcepcion & vbCrLf & "Puede que que FileStream.Close() no se haya ejecutado correctamente. Excepcion: " & exFinal.ToString()
                Else
                    m_UltimaExcepcion = exFinal.ToString()
                    hayError = True
                End If
            End Try
        End Try
        If hayError Then
            Return False
        Else
            Return True
        End If
    End Function

    ' Se genera un Texto invisible para busqueda por palabras clave
    ''' <summary>
    ''' Solo pasar objeto literal en el parametro texto.
    ''' </summary>
    ''' <param name="imagentif">Fichero TIFF simple o multipagina</param>
    ''' <param name="texto">Fichero de texto o texto literal (variable de entrada)</param>
    ''' <param name="InTextoClave">Palabras clave del documento (variable de entrada)</param>
    ''' <param name="rutaPDF">Fichero PDF destino construido a partir del contenido de texto e imagen</param>
    ''' <returns> 
    '''  0: Correcto
    '''  2: Error en la apertura de imagen
    '''  3: Error no existe directorio o no hay permisos
    '''  4: Error en el guardado del fichero PDF. La ruta no existe o sin permisos
    '''  5: Error en el guardado del fichero PDF.
    '''  7: Error imagen posiblemente danada
    '''  8: Error al crear directorio
    '''  9: Error al copiar/mover fichero
    ''' 500: Error no controlado
    ''' </returns>
    ''' <remarks></remarks>
    <ComVisible(True)> Public Function ConvertirPDF(imagentif As String, texto As String, InTextoClave As String, ByRef rutaPDF As String) As Integer
        Dim valorRetorno As Integer = 0
        valorRetorno = ResolverRuta(rutaPDF)
        Dim multiBitmap As FIMULTIBITMAP
        Dim bitmap As FIBITMAP
        Dim tamanyo As Rectangle
        Dim doc As Document
        Dim pdfWriter As PdfWriter
        Dim numPaginas As Integer
        Dim contenido As String

        Try

            ' Se carga la imagen TIFF en memoria para su visualizacion
            If Path.GetExtension(imagentif).ToLower().Contains("tif") Then
                multiBitmap = FreeImage.OpenMultiBitmap(FreeImage.GetFIFFromFilename(imagentif), imagentif, False, True, True, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                If (Not multiBitmap.IsNull) AndAlso (FreeImage.GetPageCount(multiBitmap)) > 0 Then
                    bitmap = FreeImage.LockPage(multiBitmap, 0)
                End If
            Else
                bitmap = FreeImage.LoadEx(imagentif)
            End If

            If Not bitmap.IsNull Then
                numPaginas = 1
                If Not multiBitmap.IsNull Then numPaginas = FreeImage.GetPageCount(multiBitmap)
                ' Se crea la plantilla PDF
                tamanyo = New Rectangle(72 * FreeImage.GetWidth(bitmap) / FreeImage.GetResolutionX(bitmap), 72 * FreeImage.GetHeight(bitmap) / FreeImage.GetResolutionY(bitmap))
                doc = New Document(tamanyo)
                pdfWriter = iTextSharp.text.pdf.PdfWriter.GetInstance(doc, New FileStream(rutaPDF, FileMode.Create, FileAccess.Write))

                ' NOTE: Añadimos las palabras clave mediante el objeto PDF (establecemos metadatos sin reiniciar los previos)
                ' Acordarse de reetablecer las palabras clave que se pasan, porque si no, solo hay una copia
                If texto.EndsWith(".txt") AndAlso File.Exists(texto) Then
                    Dim stream As Stream = New FileStream(texto, FileMode.Open)
                    ' A VB array bound is the upper index, so this holds Length + 1 bytes. The
                    ' extra zero byte decodes to a NUL, which quitarBasura drops because it is
                    ' neither a letter, a digit nor whitespace.
                    Dim bytes As Byte() = New Byte(stream.Length) {}
                    Try
                        stream.Read(bytes, 0, bytes.Length)
                        If bytes.Length > 0 Then
                            ' The bytes are decoded in the system default encoding.
                            contenido = System.Text.Encoding.Default.GetString(bytes)
                        End If
                    Finally
                        stream.Close()
                    End Try
                Else
                    contenido = texto
                End If
                ' Stored keywords are appended to the searchable text as well as going into the
                ' metadata.
                If Not String.IsNullOrEmpty(m_PalabrasClave) Then
                    contenido &= " " & m_PalabrasClave
                End If
                ' Keywords are document metadata, so they must be added before doc.Open.
                ' iTextSharp rejects metadata added to an open document.
                If InTextoClave IsNot Nothing Then
                    doc.AddKeywords(InTextoClave)
                End If
                If oMetaDatos.bYaInicializado Then
                    pdfWriter.XmpMetadata = oMetaDatos.ObtenerStream
                End If
                ' Abrimos el recuento de paginas en el pdf
                doc.Open()

                ' NOTE: Flujo tal como se genera, sin contenido visible
                Dim lineasLista() As String = contenido.Split(ControlChars.Cr)
                Dim numLineasEscritas As Integer = 0
                Dim contador As Integer = 0
                Dim delimitador As String

                '1448x1092 es el tamanyo en pixeles de una imagen de resolucion 150x150 con una hoja A4 en horizontal
                '60 son los saltos de linea que entran en una hoja A4 si se escribe con la fuente COURIER a tamanyo 8
                Dim linepp As Integer = CInt((60 * (72 * FreeImage.GetHeight(bitmap) / FreeImage.GetResolutionY(bitmap))) / 822.24)
                ' When the text needs more pages than the image has, the page takes 90 lines
                ' joined by "---" instead of line breaks. For example, 200 lines at 61 per page
                ' gives Int(3.27) = 3, which is more than 2 pages. lineasLista.Length also counts
                ' empty lines.
                If Int(lineasLista.Length / linepp) > numPaginas Then
                    linepp = CInt((90 * (72 * FreeImage.GetHeight(bitmap) / FreeImage.GetResolutionY(bitmap))) / 822.24)
                    delimitador = "---" ' Separamos las lineas con tres guiones
                Else
                    delimitador = vbCrLf
                End If
                ' There is one slot to start with, so an image with a single page gets all the
                ' text in slot 0.
                Dim textoPorPaginas(0) As String
                ' Text is dealt out in page order. Only non-empty lines count towards linepp.
                ' contador never passes numPaginas - 1, so every line beyond that lands on the
                ' last page.
                For Each s As String In lineasLista
                    s = quitarBasura(s).Trim
                    If Not String.IsNullOrEmpty(s) Then
                        ' Probamos a meter todas las lineas de golpe
                        textoPorPaginas(contador) &= s & delimitador
                        numLineasEscritas += 1
                    End If

                    If numPaginas > 1 Then
                        If contador < numPaginas - 1 Then
                            ' After an advance the new slot is still Nothing. A following empty
                            ' line leaves numLineasEscritas on the same multiple of linepp, and
                            ' this check stops contador from advancing a second time.
                            If numLineasEscritas > 0 AndAlso textoPorPaginas(contador) IsNot Nothing Then
                                If numLineasEscritas Mod linepp = 0 Then
                                    contador += 1
                                    ReDim Preserve textoPorPaginas(contador)
                                End If
                            End If
                        End If
                    End If
                Next
                '
                Dim cb As PdfContentByte = pdfWriter.DirectContent
                For pg As Integer = 0 To numPaginas - 1
                    If pg > 0 Then
                        bitmap = FreeImage.LockPage(multiBitmap, pg)
                        If Not bitmap.IsNull Then
                            doc.SetPageSize(New Rectangle(72 * FreeImage.GetWidth(bitmap) / FreeImage.GetResolutionX(bitmap), 72 * FreeImage.GetHeight(bitmap) / FreeImage.GetResolutionY(bitmap)))
                            doc.NewPage()
                        End If ' If (Not bitmap.IsNull)
                    End If ' If pg > 0 Then
                    If Not bitmap.IsNull Then
                        Dim iim As iTextSharp.text.Image
                        Dim anchuraDpis As Integer = FreeImage.GetResolutionX(bitmap)
                        ' Creamos un MemoryStream para almacenar los datos
                        Dim imageStream As FIMEMORY = FreeImage.OpenMemory(IntPtr.Zero, 0)
                        ' Guardamos la imagen en el MemoryStream en el formato de origen
                        ' usando el método FreeImage.SaveToMemory()
                        If Path.GetExtension(imagentif).ToLower().Contains("tif") Then
                            FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_TIFF, bitmap, imageStream, 0)
                        ElseIf Path.GetExtension(imagentif).ToLower() = ".jpg" OrElse Path.GetExtension(imagentif).ToLower() = ".jpeg" Then
                            FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_JPEG, bitmap, imageStream, 0)
                        ElseIf Path.GetExtension(imagentif).ToLower() = ".png" Then
                            FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_PNG, bitmap, imageStream, 0)
                        Else ' Si no es ninguna de las anteriores, metemos BMP por defecto
                            FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_BMP, bitmap, imageStream, 0)
                        End If

                        ' Cargamos la imagen en un array de bytes
                        ' usando el método FreeImage.AcquireMemory()
                        Dim mem_ptr As System.IntPtr = System.IntPtr.Zero
                        Dim longitud As Integer = 0
                        FreeImage.AcquireMemory(imageStream, mem_ptr, longitud)
                        If longitud = 0 Then
                            FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_BMP, bitmap, imageStream, 0)
                            mem_ptr = System.IntPtr.Zero
                            longitud = 0
                            FreeImage.AcquireMemory(imageStream, mem_ptr, longitud)
                        End If
                        ' As above, this holds longitud + 1 bytes, and only longitud are copied.
                        Dim arrayBytes(longitud) As Byte
                        System.Runtime.InteropServices.Marshal.Copy(mem_ptr, arrayBytes, 0, longitud)

                        ' ...y cargamos los datos del array de bytes en un MemoryStream 
                        Dim memStreamEX As New System.IO.MemoryStream(arrayBytes)
                        ' ...y liberamos el MemoryStream original
                        FreeImage.CloseMemory(imageStream)
                        ' Creamos nuestro objeto iTextSharp.text.Image usando el MemoryStream
                        iim = iTextSharp.text.Image.GetInstance(memStreamEX.ToArray)
                        memStreamEX.Close()
                        iim.ScalePercent(72 / CSng(anchuraDpis) * 100, 72 / FreeImage.GetResolutionY(bitmap) * 100)
                        iim.SetAbsolutePosition(0, 0)
                        ' Insertamos el contenido visible en el PDF
                        cb.AddImage(iim, True)

                        ' Adicionamos los textos invisibles en cada pagina para realizar busquedas
                        If pg < textoPorPaginas.Length Then
                            ' The image was drawn on DirectContent, which iTextSharp renders above
                            ' the flowing content of doc.Add, so the scan covers this Courier
                            ' paragraph. The text stays in the page for searching while the image
                            ' hides it.
                            doc.Add(New Paragraph(textoPorPaginas(pg), New Font(FontFactory.GetFont("Courier", 8, Font.NORMAL))))
                        End If

                        ' Liberamos el bitmap
                        If multiBitmap.IsNull Then
                            FreeImage.Unload(bitmap)
                        Else
                            FreeImage.UnlockPage(multiBitmap, bitmap, False)
                        End If
                    End If ' If Not bitmap.IsNull
                Next 'Next pg
                If Not multiBitmap.IsNull Then
                    FreeImage.CloseMultiBitmap(multiBitmap, 0)
                Else
                End If
            Else
                ' Ni MultiBitmap ni Bitmap
                valorRetorno = 3
            End If 'If(Not bitmap.IsNull)

        Catch ex As Exception
            ' Only the message is kept here, with no stack trace.
            m_UltimaExcepcion = ex.Message
            valorRetorno = 500
        Finally
            Try
                ' doc is never assigned when loading failed. A failure to close the PDF is
                ' reported as 500.
                If doc IsNot Nothing Then doc.Close()
                GC.Collect()
                GC.WaitForPendingFinalizers()
            Catch ex As Exception
                m_UltimaExcepcion = ex.Message
                valorRetorno = 500
            End Try
        End Try
        If valorRetorno <> 500 Then m_UltimaExcepcion = Excepciones(valorRetorno)
        Return valorRetorno
    End Function

    ''' <summary>
    ''' This keeps letters, digits, whitespace, "_", "-" and "@". For example, "Fact.#12/a" becomes
    ''' "Fact12a".
    ''' </summary>
    Private Function quitarBasura(ByVal str As String) As String
        Dim retorno As String = ""
        For Each c As Char In str
            If Char.IsLetterOrDigit(c) Or Char.IsWhiteSpace(c) Or c = "_"c Or c = "-"c Or c = "@"c Then
                retorno &= c
            End If
        Next
        Return retorno
    End Function

    ' ConvertirPDF(string,string,ref string) -> convierte un fichero TIFF (o varios) y texto en un PDF
    '										en el que el texto se incrustra dentro de los caracteres de la imagen
    ' Incrustado de informacion
    <ComVisible(True)> Public Function ConvertirPDF(imagentif As String, texto As String, ByRef rutaPDF As String) As Integer
        ' Passing Nothing means no keywords are added to the metadata.
        Return ConvertirPDF(imagentif, texto, Nothing, rutaPDF)
    End Function

#End Region
End Class
