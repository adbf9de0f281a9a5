Imports System.IO
Imports System.Text
Imports RalraNix
Imports Xunit

''' <summary>
''' Tests the hashing helpers and the INI-driven metadata path. CalcularValoresHash must give the
''' same digest for a string, its bytes and a file, in both hex and raw form. obmezaUsePDfMetadata
''' reads an INI section, builds identifiers, replaces $variables$ and loads the result into
''' PdfNet.CMetaDatos, whose add, read, remove and XMP output are checked last. Every file goes in
''' the shared folder Carpeta. Two tests change module-level state (propRalraNix.oMetaDatos and
''' nombreSeccionMetadatos), and one puts the section name back in a Finally.
''' </summary>
Public Class HashYMetadatosTests

    <Fact>
    Public Sub CalcularValoresHash_DaLaHuellaDeCadaAlgoritmo()
        ' The digests of "abc" published for each algorithm.
        Dim esperados As New Dictionary(Of CalcularValoresHash.Algorithm, String) From {
            {CalcularValoresHash.Algorithm.MD5, "900150983CD24FB0D6963F7D28E17F72"},
            {CalcularValoresHash.Algorithm.SHA1, "A9993E364706816ABA3E25717850C26C9CD0D89D"},
            {CalcularValoresHash.Algorithm.SHA256, "BA7816BF8F01CFEA414140DE5DAE2223B00361A396177A9CB410FF61F20015AD"},
            {CalcularValoresHash.Algorithm.SHA384, "CB00753F45A35E8BB5A03D699AC65007272C32AB0EDED1631A8B605A43FF5BED8086072BA1E7CC2358BAECA134C825A7"},
            {CalcularValoresHash.Algorithm.SHA512, "DDAF35A193617ABACC417349AE20413112E6FA4E89A97EA20A9EEEE64B55D39A2192992A274FC1A836BA3C23A3FEEBBD454D4423643CE80E2A9AC94FA54CA49F"}}
        ' WriteAllText writes UTF-8 with no byte-order mark, so the file holds just the three
        ' bytes of "abc" and its digest must equal the string's.
        Dim archivo As String = Path.Combine(Carpeta, "abc.txt")
        File.WriteAllText(archivo, "abc")
        ' Each algorithm goes through all five entry points: the _Str forms return hex with no
        ' separators, and the _B forms return raw bytes that BitConverter turns into the same text
        ' once its dashes are removed.
        For Each par In esperados
            Assert.Equal(par.Value, CalcularValoresHash.HashString_Str("abc", par.Key))
            Assert.Equal(par.Value, CalcularValoresHash.HashByteArray_Str(Encoding.ASCII.GetBytes("abc"), par.Key))
            Assert.Equal(par.Value, CalcularValoresHash.HashArchivo_Str(archivo, par.Key))
            Assert.Equal(par.Value, BitConverter.ToString(CalcularValoresHash.HashString_B("abc", par.Key)).Replace("-", ""))
            Assert.Equal(par.Value, BitConverter.ToString(CalcularValoresHash.HashArchivo_B(archivo, par.Key)).Replace("-", ""))
        Next
        ' A string is hashed as its UTF-8 bytes, so accented letters are not lost.
        Dim utf8 As Byte() = Encoding.UTF8.GetBytes("año")
        Assert.Equal(CalcularValoresHash.HashByteArray_Str(utf8, CalcularValoresHash.Algorithm.SHA256), CalcularValoresHash.HashString_Str("año", CalcularValoresHash.Algorithm.SHA256))
        ' Comparing with the framework's own SHA256 keeps the check from resting only on the
        ' library agreeing with itself.
        Assert.Equal(Security.Cryptography.SHA256.Create().ComputeHash(utf8), CalcularValoresHash.HashString_B("año", CalcularValoresHash.Algorithm.SHA256))
    End Sub

    <Fact>
    Public Sub CalcularValoresHash_FallosDeArchivoYAlgoritmo()
        Dim falta As String = Path.Combine(Carpeta, "no-existe")
        ' A missing file is reported as an empty string by the text form and as Nothing by the
        ' byte form, not as an exception.
        Assert.Equal("", CalcularValoresHash.HashArchivo_Str(falta, CalcularValoresHash.Algorithm.SHA256))
        Assert.Null(CalcularValoresHash.HashArchivo_B(falta, CalcularValoresHash.Algorithm.SHA256))
        ' 9 names none of the algorithms used above; Assert.Throws matches the type exactly, so
        ' the call must throw a plain Exception and not a subclass.
        Assert.Throws(Of Exception)(Function() CalcularValoresHash.HashString_Str("abc", CType(9, CalcularValoresHash.Algorithm)))
    End Sub

    ''' <summary>
    ''' Writes the given text to a file named in Carpeta and returns its path; each test passes its
    ''' own name so files don't clash.
    ''' </summary>
    Private Function Ini(ByVal nombre As String, ByVal contenido As String) As String
        Dim ruta As String = Path.Combine(Carpeta, nombre)
        File.WriteAllText(ruta, contenido)
        Return ruta
    End Function

    <Fact>
    Public Sub ObtenerClavesValoresSeccionIni_LeeLosParesDeSuSeccionHastaLaSiguiente()
        ' A blank line does not end the section, and a line with no "=" is skipped.
        Dim ruta As String = Ini("a.ini", "[Otra]" & vbCrLf & "x=1" & vbCrLf & "[METADATOS]" & vbCrLf & "Titulo=Informe" & vbCrLf &
                                 "Formula=a=b" & vbCrLf & vbCrLf & "sin igual" & vbCrLf & "Tarde=no" & vbCrLf & "[Otra]" & vbCrLf & "y=2")
        ' The result is flat, alternating key and value. "Formula=a=b" splits at the first "="
        ' only, the section name matches whatever its case, and neither [Otra] section adds
        ' anything.
        Assert.Equal({"Titulo", "Informe", "Formula", "a=b", "Tarde", "no"}, obmezaUsePDfMetadata.ObtenerClavesValoresSeccionIni(ruta, "Metadatos"))
    End Sub

    <Fact>
    Public Sub CalcularIdentificador_RecortaElOrganoYFechaElNumero()
        ' A 13-character organ is cut to its first nine characters, "ORGANO123", and an empty one
        ' becomes nine zeros. The number part is twelve zeros, the year and then 14 digits.
        Dim id As String = obmezaUsePDfMetadata.CalcularIdentificador("ORGANO1234567")
        Assert.Matches("^ES_ORGANO123_" & Now.Year & "_000000000000" & Now.Year & "\d{14}$", id)
        Assert.StartsWith("ES_000000000_", obmezaUsePDfMetadata.CalcularIdentificador(""))
    End Sub

    <Fact>
    Public Sub SustituirVariable_CambiaLasVariablesConocidas()
        Dim v As String = "$Software+Version$"
        ' The string is changed in place. The second argument is the organ, and only
        ' $identificador$ uses it; the name is matched whatever its case, as the INI test with
        ' $software+version$ also shows.
        obmezaUsePDfMetadata.sustituirVariable(v, "")
        Assert.Equal("RalraNix PdfNet 1.0", v)
        v = "$identificador$"
        obmezaUsePDfMetadata.sustituirVariable(v, "ORG")
        Assert.StartsWith("ES_ORG_", v)
        v = "$fechahora$"
        obmezaUsePDfMetadata.sustituirVariable(v, "")
        ' Only the date part is compared, because the time moves on between the call and the
        ' check.
        Assert.Equal(Now.ToString("yyyy-MM-dd"), v.Substring(0, 10))
        ' Hour and minute have two digits, and the offset is the machine's own.
        v = "$marcahora$"
        obmezaUsePDfMetadata.sustituirVariable(v, "")
        Assert.Matches("^\d{4}-\d{2}-\d{2}T\d{2}:\d{2}[+-]\d{2}:\d{2}$", v)
        Assert.EndsWith(DateTimeOffset.Now.ToString("zzz"), v)
        v = "$desconocida$"
        ' An unknown variable is left exactly as written, dollar signs included.
        obmezaUsePDfMetadata.sustituirVariable(v, "")
        Assert.Equal("$desconocida$", v)
    End Sub

    <Fact>
    Public Sub AnnadirMetadatosIni_CargaLaSeccionConSusVariablesYElIndicadorCSV()
        ' False covers both a missing file and a file without the default section, Metadatos.
        Assert.False(obmezaUsePDfMetadata.annadirMetadatosIni(Path.Combine(Carpeta, "no-existe.ini")))
        Assert.False(obmezaUsePDfMetadata.annadirMetadatosIni(Ini("vacio.ini", "[Otra]" & vbCrLf & "x=1")))

        ' A fresh CMetaDatos keeps entries left in the shared object by other tests out of the
        ' checks below.
        obmezaUsePDfMetadata.propRalraNix.oMetaDatos = New PdfNet.CMetaDatos
        Dim ruta As String = Ini("m.ini", "[Metadatos]" & vbCrLf & "Organo=AYTO" & vbCrLf & "Titulo=Informe" & vbCrLf &
                                 "Id=$identificador$" & vbCrLf & "Valor CSV=si")
        ' Organo feeds $identificador$, so Id starts with ES_AYTO_.
        Assert.True(obmezaUsePDfMetadata.annadirMetadatosIni(ruta))
        Dim meta As PdfNet.CMetaDatos = obmezaUsePDfMetadata.propRalraNix.oMetaDatos
        Assert.Equal("Informe", meta.ObtenerMetadato("Titulo"))
        Assert.StartsWith("ES_AYTO_", meta.ObtenerMetadato("Id"))
        ' The "Valor CSV" key is not stored as metadata; it only turns on ponerMetadatoCSV, which
        ' is why its lookup below gives "".
        Assert.True(obmezaUsePDfMetadata.propRalraNix.ponerMetadatoCSV)
        Assert.Equal("", meta.ObtenerMetadato("Valor CSV"))
    End Sub

    <Fact>
    Public Sub PdfNetAnnadirMetadatosIni_SinRutaLeeElIniDeLaAplicacion()
        ' This is the application's own INI path; its directory may not exist yet, so it is
        ' created, and the file is deleted afterwards.
        Dim ruta As String = obmezaUsePDfMetadata.rutaIniMetadatos()
        Assert.Equal("MetadatosPDF.ini", Path.GetFileName(ruta))
        Directory.CreateDirectory(Path.GetDirectoryName(ruta))
        File.WriteAllText(ruta, "[Datos]" & vbCrLf & "Autor=Ana" & vbCrLf & "Programa=$software+version$")
        Try
            Dim pdf As New PdfNet()
            ' Nothing as the path means the application INI. The "Datos" section is remembered in
            ' nombreSeccionMetadatos, so the Finally restores "Metadatos" for later tests.
            Assert.True(pdf.annadirMetadatosIni(Nothing, "Datos"))
            Assert.Equal("Ana", pdf.oMetaDatos.ObtenerMetadato("Autor"))
            Assert.Equal("RalraNix PdfNet 1.0", pdf.oMetaDatos.ObtenerMetadato("Programa"))
        Finally
            obmezaUsePDfMetadata.nombreSeccionMetadatos = "Metadatos"
            File.Delete(ruta)
        End Try
    End Sub

    <Fact>
    Public Sub CMetaDatos_AnnadeObtieneEliminaYEscribeXmp()
        Dim meta As New PdfNet.CMetaDatos
        ' Adding returns 0; adding a key that is already there returns 1 and keeps the first
        ' value.
        Assert.Equal(0, meta.AnnadirMetaDato("Title", "Informe anual"))
        Assert.Equal(1, meta.AnnadirMetaDato("Title", "Otro"))
        Assert.Equal("Informe anual", meta.ObtenerMetadato("Title"))
        Assert.Equal("Informe anual", meta.ObtenerColeccionMetadatos()("Title"))
        ' The count of 2 is Title plus a Producer entry that the collection already holds, which
        ' is removed below.
        Assert.Equal(2, meta.ObtenerInfo().Count)
        Dim xmp As String = Encoding.UTF8.GetString(meta.ObtenerStream())
        Assert.Contains("x:xmpmeta", xmp)
        Assert.Contains("Informe anual", xmp)

        ' Once the last entry is gone the collection counts as empty.
        Assert.Equal(0, meta.EliminarMetaDato("Title"))
        Assert.Equal("", meta.ObtenerMetadato("Title"))
        ' With Producer also gone nothing is left, so the three getters return Nothing instead of
        ' empty results.
        meta.EliminarMetaDato("Producer")
        Assert.Null(meta.ObtenerInfo())
        Assert.Null(meta.ObtenerStream())
        Assert.Null(meta.ObtenerColeccionMetadatos())
        ' Removing a key that is absent returns 1.
        Assert.Equal(1, meta.EliminarMetaDato("Title"))
    End Sub
End Class
