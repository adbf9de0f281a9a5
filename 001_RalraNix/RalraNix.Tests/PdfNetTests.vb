Imports System.IO
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports FreeImageAPI
Imports iTextSharp.text.pdf
Imports RalraNix
Imports Xunit

''' <summary>
''' Exercises PdfNet on files in Carpeta: error codes and their messages, the stored TSA password,
''' the PKCS#12 password check, writing and reading metadata, encryption, PDF/A detection, CMS
''' signing, choosing a certificate in the modal dialog, image and TIFF conversion through
''' FreeImage, and the CSV value. Test PDFs come from CrearPdf and are inspected with iTextSharp's
''' PdfReader or with the pdfimages and pdftotext tools run through Ejecutar. The last test calls
''' ValidarLicencia, gets a refusal, and checks that every licensed entry point answers with 10,
''' False or Nothing and leaves files untouched.
''' </summary>
Public Class PdfNetTests

    ''' <summary>
    ''' The pdfaid part 1 and conformance B mark a document as PDF/A-1b, which is what
    ''' IsPDFADocument recognises.
    ''' </summary>
    Private Const XmpPdfA As String = "<x:xmpmeta xmlns:x=""adobe:ns:meta/""><rdf:RDF xmlns:rdf=""http://www.w3.org/1999/02/22-rdf-syntax-ns#"">" &
        "<rdf:Description rdf:about="""" xmlns:pdfaid=""http://www.aiim.org/pdfa/ns/id/""><pdfaid:part>1</pdfaid:part>" &
        "<pdfaid:conformance>B</pdfaid:conformance></rdf:Description></rdf:RDF></x:xmpmeta>"

    <Fact>
    Public Sub CasoError_DaElTextoDelCodigoYElUltimoError()
        Dim pdf As New PdfNet()
        Dim meta As Hashtable = Nothing
        ' A missing input gives code 3 and also records it as the last error.
        Assert.Equal(3, pdf.LeerMetadatos(Path.Combine(Carpeta, "no-existe.pdf"), meta))
        Assert.Equal("No existe Fichero de entrada", pdf.CasoError(3))
        Assert.Equal(pdf.CasoError(3), pdf.UltimoError())
        ' Code 500 has no message of its own and answers with the last recorded one, while 12
        ' falls outside the message table and throws.
        Assert.Equal(pdf.UltimoError(), pdf.CasoError(500))
        Assert.Throws(Of IndexOutOfRangeException)(Function() pdf.CasoError(12))
    End Sub

    <Fact>
    Public Sub PasswordSelladoTiempo_DevuelveLoQueSeGuardo()
        ' Twelve characters: the shift table of ten is used once and a half.
        Dim pdf As New PdfNet With {.PasswordSelladoTiempo = "clave-TSA-12"}
        Assert.Equal("clave-TSA-12", pdf.PasswordSelladoTiempo)
        ' Setting Nothing reads back as an empty string, not as Nothing.
        pdf.PasswordSelladoTiempo = Nothing
        Assert.Equal("", pdf.PasswordSelladoTiempo)
    End Sub

    <Fact>
    Public Sub ValidoPassword_AbreElPkcs12SoloConSuContrasenna()
        ' Called only so that c.pfx exists at RutaPfx before it is opened.
        Certificado()
        Dim pdf As New PdfNet()
        Assert.True(pdf.validoPassword(RutaPfx, Clave))
        Assert.False(pdf.validoPassword(RutaPfx, "otra"))
    End Sub

    <Fact>
    Public Sub AgnadirMetadatos_LosEscribeYLeerMetadatosLosDevuelve()
        Dim ruta As String = CrearPdf("meta.pdf")
        Dim pdf As New PdfNet()
        pdf.oMetaDatos.AnnadirMetaDato("Title", "Informe anual")
        ' The metadata goes into the same file in place; the reads below use the same path.
        Assert.True(pdf.agnadirMetadatos(ruta))

        Dim tabla As Hashtable = Nothing
        Assert.Equal(0, pdf.LeerMetadatos(ruta, tabla))
        Assert.Equal("Informe anual", tabla("Title"))
        Dim meta As PdfNet.CMetaDatos = Nothing
        ' Both overloads of LeerMetadatos, the Hashtable one and the CMetaDatos one, return 0 and
        ' the same title.
        Assert.Equal(0, pdf.LeerMetadatos(ruta, meta))
        Assert.Equal("Informe anual", meta.ObtenerMetadato("Title"))
        Dim lector As New PdfReader(ruta)
        ' The title is also written into the XMP stream, not just the Info dictionary.
        Assert.Contains("Informe anual", Text.Encoding.UTF8.GetString(lector.Metadata))
        lector.Close()
        Assert.Equal(3, pdf.LeerMetadatos(ruta & ".no", meta))
    End Sub

    <Fact>
    Public Sub EncriptarPDF_SoloSeAbreConContrasenna()
        Dim ruta As String = CrearPdf("cifrado.pdf")
        Dim pdf As New PdfNet()
        Assert.True(pdf.encriptarPDF(ruta, "propietario", "usuario"))
        ' The file is encrypted in place, so opening it without a password now fails.
        Assert.ThrowsAny(Of Exception)(Function() New PdfReader(ruta))
        Dim lector As New PdfReader(ruta, Text.Encoding.ASCII.GetBytes("propietario"))
        Assert.Equal(1, lector.NumberOfPages)
        lector.Close()
        ' A missing file gives False rather than an exception.
        Assert.False(pdf.encriptarPDF(ruta & ".no", "propietario", "usuario"))
    End Sub

    <Fact>
    Public Sub IsPDFADocument_ReconoceElPdfAYNoLoCambia()
        Dim pdfa As String = CrearPdf("a.pdf", XmpPdfA)
        Dim pdf As New PdfNet()
        Assert.True(pdf.IsPDFADocument(pdfa))
        Assert.False(pdf.IsPDFADocument(CrearPdf("normal.pdf")))
        ' A PDF/A document is neither encrypted nor given metadata.
        Dim antes As Byte() = File.ReadAllBytes(pdfa)
        pdf.oMetaDatos.AnnadirMetaDato("Title", "x")
        Assert.True(pdf.encriptarPDF(pdfa, "propietario", "usuario"))
        Assert.True(pdf.agnadirMetadatos(pdfa))
        ' Both calls above return True, yet the bytes match the file from before, so True here
        ' means the request was handled, not that the file changed.
        Assert.Equal(antes, File.ReadAllBytes(pdfa))
    End Sub

    <Fact>
    Public Sub SignMsg_FirmaElMensajeConElCertificado()
        Dim datos As Byte() = Text.Encoding.UTF8.GetBytes("mensaje")
        Dim cms As New SignedCms()
        ' False keeps the message inside the CMS, which is why Decode alone gives the content
        ' back; CheckSignature(True) checks only the signature, not the chain, since the
        ' certificate is self-signed.
        cms.Decode(New PdfNet().SignMsg(datos, Certificado(), False))
        cms.CheckSignature(True)
        Assert.Equal(datos, cms.ContentInfo.Content)
        Assert.Equal(Certificado().Thumbprint, cms.SignerInfos(0).Certificate.Thumbprint)
    End Sub

    <Fact>
    Public Sub SeleccionarCertificado_Da1ConElAlmacenVacioYElCertificadoElegido()
        ' Mono's X509Store() opens the store "MY" of the tests' own XDG_CONFIG_HOME.
        Dim pdf As New PdfNet(), elegido As X509Certificate2 = Nothing
        ' With nothing in the store the dialog is never reached and the result is 1.
        Assert.Equal(1, pdf.SeleccionarCertificado(elegido))
        Using store As New X509Store("MY")
            store.Open(OpenFlags.ReadWrite)
            ' Only the certificate's public RawData is added, which is enough for the dialog to
            ' list it.
            store.Add(New X509Certificate2(Certificado().RawData))
        End Using
        ' The timer has to be started before the call, because SeleccionarCertificado blocks in
        ' the modal dialog and the tick fires inside that dialog's message loop.
        Responder(True)
        Assert.Equal(0, pdf.SeleccionarCertificado(elegido))
        Assert.Equal(Certificado().Thumbprint, elegido.Thumbprint)
        ' Cancelar gives an empty collection, which has no (0).
        Dim antes As X509Certificate2 = elegido
        Responder(False)
        Assert.Equal(500, pdf.SeleccionarCertificado(elegido))
        ' On Cancelar the ByRef argument keeps the object it already held.
        Assert.Same(antes, elegido)
    End Sub

    ''' <summary>
    ''' Builds a multi-page TIFF with one page per image. Each stream is rewound first because
    ''' Imagenes leaves it at its end after Save.
    ''' </summary>
    Private Function TiffDe(ByVal nombre As String, ByVal imagenes As List(Of Stream)) As String
        Dim ruta As String = Path.Combine(Carpeta, nombre)
        Dim multi As FIMULTIBITMAP = FreeImage.OpenMultiBitmap(FREE_IMAGE_FORMAT.FIF_TIFF, ruta, True, False, True)
        For Each s As Stream In imagenes
            s.Position = 0
            Dim dib As FIBITMAP = FreeImage.LoadFromStream(s, FREE_IMAGE_FORMAT.FIF_PNG)
            FreeImage.AppendPage(multi, dib)
            FreeImage.Unload(dib)
        Next
        FreeImage.CloseMultiBitmap(multi)
        Return ruta
    End Function

    <Fact>
    Public Sub ConvertirListaImagenATIF_AnnadeLasImagenesTrasLaPrimera()
        Dim ruta As String = Path.Combine(Carpeta, "lista.tif")
        Dim multi As FIMULTIBITMAP = FreeImage.OpenMultiBitmap(FREE_IMAGE_FORMAT.FIF_TIFF, ruta, True, False, True)
        ' The first image is read but not appended: the caller's multi-page bitmap starts with it.
        Assert.True(New PdfNet().ConvertirListaImagenATIF(Imagenes(100, 200, 300), multi))
        FreeImage.CloseMultiBitmap(multi)
        ' Reopened read-only to count pages: three images gave two pages, and page index 1 is the
        ' third image, 300 wide.
        multi = FreeImage.OpenMultiBitmap(FREE_IMAGE_FORMAT.FIF_TIFF, ruta, False, True, True)
        Assert.Equal(2, FreeImage.GetPageCount(multi))
        Dim pagina As FIBITMAP = FreeImage.LockPage(multi, 1)
        Assert.Equal(300UI, FreeImage.GetWidth(pagina))
        FreeImage.UnlockPage(multi, pagina, False)
        FreeImage.CloseMultiBitmap(multi)
    End Sub

    <Fact>
    Public Sub ConvertirPDF_HaceUnaPaginaPorImagenConSusPalabrasClave()
        ' The images are 100 and 200 pixels wide, both 300 tall.
        Dim tiff As String = TiffDe("paginas.tif", Imagenes(100, 200))
        Dim pdf As New PdfNet()
        Dim destino As String = "convertido.pdf"
        Dim codigo As Integer = pdf.ConvertirPDF(tiff, "linea uno" & vbCr & "linea dos", "factura, 2026", destino)
        ' Whatever code comes back, UltimoError holds its message.
        Assert.Equal(pdf.UltimoError(), pdf.CasoError(codigo))

        Dim lector As New PdfReader(destino)
        Assert.Equal(2, lector.NumberOfPages)
        ' Each page takes the size of its image: the second is twice as wide.
        Assert.Equal(2 * lector.GetPageSizeWithRotation(1).Width, lector.GetPageSizeWithRotation(2).Width)
        Assert.Equal("factura, 2026", lector.Info("Keywords"))
        lector.Close()
        Dim falta As String = "x.pdf"
        ' This three-argument overload takes input, text and destination; a missing input gives 3.
        Assert.Equal(3, pdf.ConvertirPDF(Path.Combine(Carpeta, "no-existe.tif"), "texto", falta))
    End Sub

    <Fact>
    Public Sub ConvertirPDFYPDFA_SeExportanConSuNombreEnMinuscula()
        ' C# and reflection see one spelling for all overloads; Visual Basic takes it from the first declaration it compiles.
        Dim nombres = GetType(PdfNet).GetMethods().Select(Function(m) m.Name).Where(Function(n) n.ToLower() = "convertirpdf" OrElse n.ToLower() = "convertirpdfa")
        ' GetMethods lists every public overload; after Distinct only two spellings may be left,
        ' and ordinal sorting keeps their case.
        Assert.Equal(New String() {"convertirPDF", "convertirPDFA"}, nombres.Distinct().OrderBy(Function(n) n, StringComparer.Ordinal))
    End Sub

    <Fact>
    Public Sub ConvertirPDF_EscalaCadaEjeConSuResolucionYLeeElTextoDelFichero()
        ' A fax page: 100 dpi across and 200 dpi down (3937 and 7874 dots per metre in the BMP header), so its
        ' page is 144 x 144 pt.
        Dim imagen As String = Path.Combine(Carpeta, "fax.bmp")
        ' 200 by 400 pixels at 100 and 200 dpi is 2 by 2 inches, that is 144 by 144 points.
        Using bmp As New System.Drawing.Bitmap(200, 400)
            bmp.Save(imagen, System.Drawing.Imaging.ImageFormat.Bmp)
        End Using
        Dim bytes As Byte() = File.ReadAllBytes(imagen)
        ' Offsets 38 and 42 are the horizontal and vertical pixels-per-metre fields of the BMP
        ' header: a 14-byte file header, then offsets 24 and 28 of the info header.
        BitConverter.GetBytes(3937).CopyTo(bytes, 38)
        BitConverter.GetBytes(7874).CopyTo(bytes, 42)
        File.WriteAllBytes(imagen, bytes)
        Dim texto As String = Path.Combine(Carpeta, "fax.txt")
        File.WriteAllText(texto, "Recepción+fax", New Text.UTF8Encoding(False))
        Dim destino As String = "fax.pdf"
        ' In this overload the second argument is the path of a text file whose contents are read.
        Assert.Equal(0, New PdfNet().ConvertirPDF(imagen, texto, destino))
        ' pdfimages prints the resolution at which the image is drawn: it fills the page on both axes.
        Assert.Matches("\s100\s+200\s", Ejecutar("pdfimages -list '" & destino & "'"))
        Assert.Contains("Recepciónfax", Ejecutar("pdftotext '" & destino & "' -"))
    End Sub

    ''' <summary>
    ''' Uppercase hex without dashes, the same form as the stored CSV value.
    ''' </summary>
    Private Function Sha256(ByVal datos As Byte()) As String
        Return BitConverter.ToString(Security.Cryptography.SHA256.Create().ComputeHash(datos)).Replace("-", "")
    End Function

    <Fact>
    Public Sub ConvertirPDFAconCSV_ElValorCSVEsDelDocumentoYDelFirmante()
        ' The CSV value is worked out before the licence check, which then refuses the conversion.
        Dim firmante As X509Certificate2 = CadenaPfx("cadena.pfx")
        Dim pfx As String = Path.Combine(Carpeta, "cadena.pfx")
        Dim pdf As New PdfNet()
        For Each nombre As String In {"uno.tif", "dos.tif"}
            Dim tif As String = Path.Combine(Carpeta, nombre)
            File.WriteAllText(tif, nombre)
            ' The call returns False, yet the CSV value is already stored; the two files differ,
            ' so each round gives a new value that replaces the last.
            Assert.False(pdf.convertirPDFAconCSVYMetadatos(tif, pfx, Clave))
            ' Expected value: SHA-256 of the ASCII text made by joining the hex SHA-256 of the
            ' file's bytes and the signer's thumbprint.
            Dim esperado As String = Sha256(Text.Encoding.ASCII.GetBytes(Sha256(File.ReadAllBytes(tif)) & firmante.Thumbprint))
            Assert.Equal(esperado, pdf.oMetaDatos.ObtenerMetadato("Valor CSV"))
        Next
        ' With a wrong password there is no CSV value: nothing is converted and no earlier value stays.
        Dim ruta As String = "csv.pdf"
        ' A wrong PKCS#12 password gives code 4 and clears the value left by the loop.
        Assert.Equal(4, pdf.convertirPDFAconCSVYMetadatos(Path.Combine(Carpeta, "uno.tif"), "t", ruta, pfx, "otra"))
        Assert.Equal("", pdf.oMetaDatos.ObtenerMetadato("Valor CSV"))
    End Sub

    <Fact>
    Public Sub GetCopyrightMessage_NombraElProductoYFreeImage()
        Dim texto As String = New PdfNet().GetCopyrightMessage()
        Assert.Contains("CopiRight Lorvivex S.L.", texto)
        Assert.Contains(FreeImage.GetCopyrightMessage(), texto)
    End Sub

    <Fact>
    Public Sub SinLicencia_LosTrabajosProtegidosDan10YNoTocanNada()
        ' Both licence servers are stand-ins that always refuse.
        Dim pdf As New PdfNet()
        ' ProgLlamante is given the same program name that was passed to ValidarLicencia.
        pdf.ValidarLicencia(1, 1, 1, "RalraNix.Tests")
        pdf.ProgLlamante = "RalraNix.Tests"
        Dim doc As String = CrearPdf("protegido.pdf"), antes As Byte() = File.ReadAllBytes(doc)
        Dim tif As String = Path.Combine(Carpeta, "protegido.tif"), ruta As String = Path.Combine(Carpeta, "salida.pdf")
        ' A real PKCS#12, so that the CSV overloads get their value and reach the licence check.
        Certificado()
        ' protegido.tif is never written and s is an empty stream, yet the calls below give 10,
        ' not 3, so the licence refusal comes before any check of the input.
        Dim pfx As String = RutaPfx, s As Stream = New MemoryStream()
        Dim codigos As Integer() = {
            pdf.ConvertirPDFA(tif, "t", ruta), pdf.ConvertirPDFA(tif, "t", "k", ruta), pdf.ConvertirPDFA({tif}, ruta),
            pdf.convertirPDFAconCSVYMetadatos(tif, "t", ruta, pfx, Clave), pdf.convertirPDFAconCSVYMetadatos(tif, "t", "k", ruta, pfx, Clave),
            pdf.ConvertirPDF({tif}, ruta), pdf.ConvertirYFirmarTiff(tif, ruta, pfx, Clave),
            pdf.ConvertirYFirmarTiff(tif, ruta, pfx, Clave, True), pdf.ConvertirYFirmarTiff(tif, ruta, pfx, Clave, True, False),
            pdf.ConvertifYFirmarFImg(New FIBITMAP, ruta, pfx, Clave, False),
            pdf.firmarPDF(doc, pfx, Clave), pdf.firmarPDF(doc, pfx, Clave, True), pdf.firmarPDF(doc, pfx, Clave, True, Nothing),
            pdf.firmarYEncriptarPDF(doc, pfx, Clave, True, "o", "u"), pdf.firmarYEncriptarPDF(doc, pfx, Clave, "o", "u"),
            pdf.AgnadirPalabrasClave(doc, "k"), pdf.ExtraerImagnes(doc, ruta),
            pdf.ConvertirYFirmarTiffEnMemoria(s, ruta, pfx, Clave, True, ".tif", "o", "u"),
            pdf.ConvertirYFirmarTiffEnMemoria(s, ruta, pfx, Clave, ".tif")}
        ' Every entry point that returns a code gives 10.
        Assert.All(codigos, Sub(codigo) Assert.Equal(10, codigo))
        Dim hechos As Boolean() = {
            pdf.convertirPDFA(tif), pdf.convertirPDFAconCSVYMetadatos(tif, pfx, Clave), pdf.convertirPDF(tif),
            pdf.convertirPDF_A_PDFA(doc), pdf.convertirPDF_A_PDFAconCSVYMetadatos(doc, pfx, Clave),
            pdf.firmarPDF(doc, True), pdf.firmarYEncriptarPDF(doc, True, "o", "u")}
        ' Every entry point that returns a Boolean gives False.
        Assert.All(hechos, Sub(hecho) Assert.False(hecho))
        Assert.Null(pdf.ConvertirImagenAPDF(s, ruta, ".tif", False))
        Assert.Null(pdf.ConvertirImagenAPDF(New FIBITMAP, ruta, ".tif", False))
        Assert.Null(pdf.convertirPDFAEnMemoria(s, ".tif"))
        Assert.Null(pdf.ConvertirListaImagenAPDF(Imagenes(100), ruta, False))
        ' The stream and bitmap entry points give Nothing.
        Assert.Null(pdf.ConvertirStreamAPDF(s))
        Assert.Equal("No se tiene licencia correcta", pdf.CasoError(10))
        Assert.Equal(pdf.CasoError(10), pdf.UltimoError())
        Assert.Equal(antes, File.ReadAllBytes(doc))
        ' The refused calls neither changed the source PDF nor created the output file.
        Assert.False(File.Exists(ruta))
    End Sub
End Class
