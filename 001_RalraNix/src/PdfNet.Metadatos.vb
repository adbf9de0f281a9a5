Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports iTextSharp.text.xml.xmp
Imports FreeImageAPI
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal

Partial Public Class PdfNet


#Region "Metadatos"

    ''' <summary>
    ''' Añade los metadatos del fichero Ini a la propiedad de metadatos del clase
    ''' </summary>
    ''' <param name="inimetadatos">Ruta del ini que contiene los metadatos</param>
    ''' <param name="metadata">Nombre de la sección de metadatos</param>
    ''' <returns>True Si se ha podido cargar o false en caso contrario</returns>
    <ComVisible(True)> _
    Public Function annadirMetadatosIni(ByVal inimetadatos As String, ByVal metadata As String) As Boolean
        ' An empty path falls back to obmezaUsePDfMetadata.rutaIniMetadatos. The other object's
        ' store is replaced by a new CMetaDatos before loading, so it starts with only the
        ' Producer entry. It is not merged with an earlier load.
        Try
            If String.IsNullOrEmpty(inimetadatos) = True Then
                inimetadatos = obmezaUsePDfMetadata.rutaIniMetadatos
            End If
            obmezaUsePDfMetadata.propRalraNix.oMetaDatos = New CMetaDatos
            obmezaUsePDfMetadata.nombreSeccionMetadatos = metadata
            obmezaUsePDfMetadata.annadirMetadatosIni(inimetadatos)

            ' If ObtenerInfo returns Nothing, reading Coleccion.Count throws and the Catch returns
            ' False. The new CMetaDatos already holds Producer, so a table is normally returned.
            Dim Coleccion As Hashtable = obmezaUsePDfMetadata.propRalraNix.oMetaDatos.ObtenerInfo()
            ' VB array bounds are upper bounds, so each array gets Count + 1 slots. For example, 3
            ' entries give arrays of 4, and index 3 stays Nothing because the loop stops at Count
            ' - 1.
            Dim claves(Coleccion.Count) As String
            Dim lastValue(Coleccion.Count) As String
            ' Keys and Values of the same unchanged Hashtable enumerate in matching order, so
            ' claves(i) pairs with lastValue(i).
            Coleccion.Keys.CopyTo(claves, 0)
            Coleccion.Values.CopyTo(lastValue, 0)
            For indice = 0 To Coleccion.Count - 1
                ' A key already present in this instance's store makes Hashtable.Add fail.
                ' AnnadirMetaDato reports that as 1, which this loop ignores, so the existing
                ' value wins.
                oMetaDatos.AnnadirMetaDato(claves(indice), lastValue(indice))
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The list is turned into PDF bytes in memory, one page per image that FreeImage can decode,
    ''' and nothing is written to disk here. Unless the class is validated, the Excepciones(10)
    ''' message is recorded and Nothing is returned.
    ''' </summary>
    Public Function ConvertirListaImagenAPDF(ByVal ImgList As List(Of Stream), ByRef rutaPDF As String, ByVal agnadirMetadatos As Boolean) As Byte()

        If Not validado Then
            m_UltimaExcepcion = Excepciones(10)
            Return Nothing
        End If

        Try


            ResolverRuta(rutaPDF)

            Dim dib As FREEIMAGEAPI.FIBITMAP
            Dim imgRect As iTextSharp.text.Rectangle
            Dim ioc As Integer

            Dim iDoc As iTextSharp.text.Document
            Dim iwriter As iTextSharp.text.pdf.PdfWriter

            ' ioc separates the first decodable image from the rest. Only that first image creates
            ' the Document and the writer, sized to itself.
            ioc = 1
            Dim mMem As MemoryStream = New MemoryStream()


            ' Streams that fail to decode add no page and do not advance ioc. If none decode, iDoc
            ' is still Nothing at Close, and the Catch returns Nothing.
            For Each stream As Stream In ImgList

                ' Rewinds so that type detection and decoding read from the start, even if the
                ' caller left the stream at its end.
                stream.Position = 0

                dib = FreeImage.LoadFromStream(stream, FreeImage.GetFileTypeFromStream(stream))



                If Not dib.IsNull Then
                    Dim cb As PdfContentByte
                    Dim memoria As UInt32
                    Dim dibdata() As Byte
                    Dim nptr As IntPtr
                    Dim nbytec As Integer
                    Dim iRes As Integer
                    Dim img As iTextSharp.text.Image
                    Dim dicMetadatos As Hashtable

                    If ioc = 1 Then

                        ' Page size in points is 72 × pixels ÷ dpi. For example, 2480 × 3508 px at
                        ' 300 dpi gives 595.2 × 841.92 points, so the page matches the image's
                        ' physical size.
                        imgRect = New iTextSharp.text.Rectangle((72 * FreeImage.GetWidth(dib)) / FreeImage.GetResolutionX(dib), (72 * FreeImage.GetHeight(dib)) / FreeImage.GetResolutionY(dib))
                        iDoc = New iTextSharp.text.Document(imgRect)

                        iwriter = PdfWriter.GetInstance(iDoc, mMem)
                        iwriter.SetPdfVersion(iTextSharp.text.pdf.PdfWriter.PDF_VERSION_1_6)


                        ' Keywords and Info entries are set before iDoc.Open(), while the document
                        ' is still unopened.
                        If Not String.IsNullOrEmpty(m_PalabrasClave) Then
                            iDoc.AddKeywords(m_PalabrasClave)
                        End If

                        ' Metadata is copied only if this instance's store holds entries and the
                        ' caller asked for it. Each key becomes a PdfName and each value a
                        ' PdfString in the Info dictionary.
                        If oMetaDatos.bYaInicializado Then
                            If agnadirMetadatos Then

                                dicMetadatos = oMetaDatos.ObtenerInfo
                                If dicMetadatos IsNot Nothing Then
                                    For Each DE As DictionaryEntry In dicMetadatos
                                        iwriter.Info.Put(New PdfName(DE.Key.ToString), New PdfString(DE.Value.ToString))
                                    Next
                                End If

                            End If
                        End If

                        iDoc.Open()

                    Else

                    End If
                    ioc += 1


                    cb = iwriter.DirectContent

                    ' Every page is sized to its own image. NewPage is ignored by iTextSharp while
                    ' the current page is still empty, so the first image does not leave a blank
                    ' page.
                    iDoc.SetPageSize(New iTextSharp.text.Rectangle((72 * FreeImage.GetWidth(dib)) / FreeImage.GetResolutionX(dib), (72 * FreeImage.GetHeight(dib)) / FreeImage.GetResolutionY(dib)))
                    iDoc.NewPage()

                    iRes = FreeImage.GetResolutionX(dib)
                    ' The bitmap is re-encoded as PNG in FreeImage memory. The pointer and size
                    ' from AcquireMemory are valid only until CloseMemory, so the copy into the
                    ' managed array must come first.
                    memoria = FreeImage.OpenMemory(IntPtr.Zero, 0)
                    FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_PNG, dib, memoria, 0)
                    nptr = IntPtr.Zero
                    nbytec = 0
                    FreeImage.AcquireMemory(memoria, nptr, nbytec)
                    ' ReDim(nbytec) allocates nbytec + 1 bytes. Copy fills the first nbytec, and
                    ' the last byte stays zero after the PNG data.
                    ReDim dibdata(nbytec)
                    Copy(nptr, dibdata, 0, nbytec)
                    FreeImage.CloseMemory(memoria)
                    img = iTextSharp.text.Image.GetInstance(dibdata)
                    ' iTextSharp takes the PNG's pixel size as its size at 100%, so scaling by 72
                    ' ÷ dpi fits the page. At 300 dpi that is 24%, and 2480 px × 0.24 gives 595.2
                    ' points.
                    img.ScalePercent(72.0F / iRes * 100.0F, 72.0F / FreeImage.GetResolutionY(dib) * 100.0F)
                    img.SetAbsolutePosition(0, 0)
                    ' The True argument writes the image inline in the page content stream, placed
                    ' at the lower-left corner.
                    cb.AddImage(img, True)

                    ' The native bitmap is freed once its PNG copy exists; undecodable streams
                    ' never allocate one.
                    FreeImage.Unload(dib)





                End If


            Next

            ' Close finishes the PDF into mMem. ToArray still works on a MemoryStream after the
            ' writer closes it.
            iDoc.Close()
            ' The PdfReader constructor parses the finished bytes, so output it cannot read sends
            ' control to the Catch.
            Dim Reader As PdfReader = New PdfReader(mMem.ToArray)
            Return mMem.ToArray


        Catch ex As Exception
            m_UltimaExcepcion = ex.Message
            Return Nothing
        Finally

        End Try

    End Function
    ''' <summary>
    ''' Each stream that is not Nothing is rewound, decoded and then closed and disposed. The caller
    ''' cannot reuse the list's streams afterwards, while fmult is supplied and kept by the caller.
    ''' </summary>
    Public Function ConvertirListaImagenATIF(ByRef ImgList As List(Of Stream), ByRef fmult As FIMULTIBITMAP) As Boolean

        Try

            Dim dib As FREEIMAGEAPI.FIBITMAP
            Dim ioc As Integer
            ioc = 1

            For Each stream As Stream In ImgList
                If stream IsNot Nothing Then

                    stream.Position = 0

                    dib = FreeImage.LoadFromStream(stream, FreeImage.GetFileTypeFromStream(stream))

                    If Not dib.IsNull Then
                        If ioc = 1 Then
                        Else
                            'añadimos siempre la siguente pagina
                            FreeImage.AppendPage(fmult, dib)
                        End If
                        ioc += 1

                        FreeImage.Unload(dib)
                    End If
                    stream.Close()
                    stream.Dispose()

                End If
            Next
            ' True means the loop finished. Any exception stores its message in m_UltimaExcepcion
            ' and returns False.
            Return True
        Catch ex As Exception
            m_UltimaExcepcion = ex.Message
            Return False
        Finally

        End Try

    End Function

    ''' <summary>
    ''' A single image stream of any format FreeImage detects becomes a one-page PDF. The page size
    ''' and scaling are the same as in ConvertirListaImagenAPDF, but no keywords or metadata are
    ''' added.
    ''' </summary>
    <ComVisible(True)> _
    Public Function ConvertirStreamAPDF(ByVal rutaTiff As System.IO.Stream) As Byte()

        If Not validado Then
            m_UltimaExcepcion = Excepciones(10)
            Return Nothing
        End If

        Dim dib As FREEIMAGEAPI.FIBITMAP

        Dim imgRect As iTextSharp.text.Rectangle

        Dim iDoc As iTextSharp.text.Document
        Dim iwriter As iTextSharp.text.pdf.PdfWriter


        Try
            rutaTiff.Position = 0

            dib = FreeImage.LoadFromStream(rutaTiff, FreeImage.GetFileTypeFromStream(rutaTiff))

            If Not dib.IsNull Then
                Dim salida As MemoryStream = New MemoryStream

                imgRect = New iTextSharp.text.Rectangle((72 * FreeImage.GetWidth(dib)) / FreeImage.GetResolutionX(dib), (72 * FreeImage.GetHeight(dib)) / FreeImage.GetResolutionY(dib))
                iDoc = New iTextSharp.text.Document(imgRect)

                ' The Finally block runs even after Return Nothing in the Catch. It frees the
                ' bitmap and closes the document, so the return below reads a finished PDF.
                Try


                    iwriter = PdfWriter.GetInstance(iDoc, salida)
                    iwriter.SetPdfVersion(iTextSharp.text.pdf.PdfWriter.PDF_VERSION_1_6)


                    iDoc.Open()

                    Dim cb As PdfContentByte = iwriter.DirectContent
                    Dim memoria As UInt32
                    Dim dibdata() As Byte
                    Dim nptr As IntPtr
                    Dim nbytec As Integer
                    Dim iRes As Integer


                    iRes = FreeImage.GetResolutionX(dib)
                    memoria = FreeImage.OpenMemory(IntPtr.Zero, 0)
                    FreeImage.SaveToMemory(FREE_IMAGE_FORMAT.FIF_PNG, dib, memoria, 0)
                    nptr = IntPtr.Zero
                    nbytec = 0
                    FreeImage.AcquireMemory(memoria, nptr, nbytec)
                    ReDim dibdata(nbytec)
                    Copy(nptr, dibdata, 0, nbytec)
                    FreeImage.CloseMemory(memoria)
                    Dim img As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(dibdata)
                    img.ScalePercent(72.0F / iRes * 100.0F, 72.0F / FreeImage.GetResolutionY(dib) * 100.0F)
                    img.SetAbsolutePosition(0, 0)
                    cb.AddImage(img, True)


                Catch ex As Exception

                    m_UltimaExcepcion = ex.Message
                    Return Nothing
                Finally
                    FreeImage.Unload(dib)
                    iDoc.Close()

                End Try

                Return salida.ToArray
            Else
                m_UltimaExcepcion = "No se podido cargar el stream pasado por parámetro"
                Return Nothing
            End If

        Catch ex As Exception
            ' After this Catch the function falls off its end, so VB returns Nothing as the
            ' result.
            m_UltimaExcepcion = ex.Message
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Clase que almacena los metadatos en una colección de objetos clave-valor(objeto)
    ''' </summary>
    <ComClass("A891245E-6E28-4087-94F2-4B9733824FCB", "80F947E4-8144-4ccc-8298-C1E15FB46DCC", "3CE9AE9C-8A88-429a-8E53-BB5101F03C50")> _
    Public Class CMetaDatos
        ''' <summary>
        ''' Titles map to values. A new Hashtable compares string keys case-sensitively, and Add
        ''' rejects duplicates.
        ''' </summary>
        Friend metadatos As Hashtable
        ''' <summary>
        ''' Gates every read: ObtenerInfo, ObtenerStream and ObtenerColeccionMetadatos return
        ''' Nothing while it is False.
        ''' </summary>
        Friend bYaInicializado As Boolean
        ''' <summary>
        ''' A new instance already holds Producer and is flagged as initialized, since
        ''' AnnadirMetaDato sets the flag.
        ''' </summary>
        Public Sub New()
            bYaInicializado = False
            'Añadimos por defecto el punto metadato de Producer,que es inmutable
            AnnadirMetaDato("Producer", "Ejemplo Software S.L.")
        End Sub
        ''' <summary>
        ''' The given table is stored by reference, so later changes through either reference are
        ''' seen by both. The flag becomes True even if info is Nothing.
        ''' </summary>
        Friend Sub New(ByVal info As Hashtable)
            bYaInicializado = False
            metadatos = info
            bYaInicializado = True
        End Sub

        ''' <summary>Añade el metadato</summary>
        ''' <param name="Titulo">Título del punto de metadato</param>
        ''' <param name="Descripcion">Contenido del punto de metadato</param>
        ''' <returns>Retorna 0 en caso de que todo se haya realizado correctamente o cualquier otro valor en su defecto</returns>
        <ComVisible(True)> Function AnnadirMetaDato(ByVal Titulo As String, ByVal Descripcion As String) As Integer
            ' A duplicate or Nothing title makes Add throw, and 1 is returned with the old value
            ' kept. For example, adding Producer to a new instance returns 1.
            Try
                'Se detecta si la lista está creada y si no se crea
                If Not bYaInicializado Then
                    bYaInicializado = True
                End If
                If metadatos Is Nothing Then
                    metadatos = New Hashtable
                End If
                metadatos.Add(Titulo, Descripcion)

            Catch ex As Exception
                Return 1 ' Si hubiera alguna excepción, retornaría 1
            End Try
            Return 0
        End Function

        ''' <summary>Elimina el metadato</summary>
        ''' <param name="Titulo">Titulo del punto de metadato que se desea eliminar</param>
        ''' <returns>Retorna 0 en caso de que todo se haya realizado correctamente o cualquier otro valor en su defecto</returns>
        <ComVisible(True)> Function EliminarMetaDato(ByVal Titulo As String) As Integer
            ' Removing an absent title does nothing. When the last entry goes, the flag resets, so
            ' reads return Nothing or "". The success path falls off the end and so returns 0.
            Try
                'Se intenta eliminar el valor de la Coleccion de metadatos
                If Not bYaInicializado Then
                    Return 1 ' Retornaría 1 si los metadatos no estuvieran inicializados 
                End If
                metadatos.Remove(Titulo)
                If metadatos.Count = 0 Then
                    bYaInicializado = False
                End If
            Catch ex As Exception
                Return 1
            End Try
        End Function

        ''' <summary>Obtiene un metadato</summary>
        ''' <param name="Titulo">Titulo del punto de metadato que se desea obtener</param>
        ''' <returns>Retorna el contenido del punto de metadato deseado</returns>
        <ComVisible(True)> Function ObtenerMetadato(ByVal Titulo As String) As String
            ' A missing title, an uninitialized store and an error all give "", so they cannot be
            ' told apart from a stored empty value.
            Try
                If bYaInicializado = True Then
                    If metadatos.ContainsKey(Titulo) Then
                        Return metadatos(Titulo) 'Intentmaos acceder al valor correspondiente al parámetro Titulo de la colecicon de metadatos
                    End If
                End If
            Catch ex As Exception
                Return ""
            End Try
            Return ""
        End Function


        ''' <summary>Obtiene todos los metadatos</summary>
        ''' <returns>Retorna los metadatos disponibles para el PDF</returns>
        <ComVisible(False)> Function ObtenerColeccionMetadatos() As Microsoft.VisualBasic.Collection
            ' Values become the Collection items and titles become its keys. Collection keys
            ' ignore case, so titles that differ only in case make Add throw, and Nothing is
            ' returned.
            Dim coll As New Collection ' Se crea la lista a devolver
            Try
                If bYaInicializado = True Then
                    Dim lenumerador As IDictionaryEnumerator = metadatos.GetEnumerator()
                    While lenumerador.MoveNext()
                        Dim elementoTecnico As DictionaryEntry = CType(lenumerador.Current, DictionaryEntry)
                        coll.Add(elementoTecnico.Value, elementoTecnico.Key)

                    End While
                    Return coll
                End If
            Catch ex As Exception
                Return Nothing 'Si se ha producido algún error o el metadatos no esta inicializado se retorna una lista nula
            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' Returns the live table rather than a copy, so callers that change it change the store.
        ''' </summary>
        Public Function ObtenerInfo() As System.Collections.Hashtable
            If bYaInicializado Then
                Return metadatos
            Else
                Return Nothing
            End If
        End Function
        ''' <summary>
        ''' The table is written as an XMP packet with iTextSharp's XmpWriter. Close completes the
        ''' packet before ToArray reads it.
        ''' </summary>
        Public Function ObtenerStream() As Byte()


            If bYaInicializado = True Then
                Dim test = New MemoryStream
                Dim escritor As XmpWriter = New XmpWriter(test, metadatos)
                escritor.Close()
                Return test.ToArray
            Else
                Return Nothing
            End If

        End Function
    End Class

End Class
