Imports System.IO
Imports System.Text

Public Module obmezaUsePDfMetadata
    Public rutaConfiguracion As String = "Lorvivex\DigiFirmaCertificada\"

    Public nombreArchivoIniMetadatos As String = "MetadatosPDF.ini"
    Public nombreSeccionMetadatos As String = "Metadatos"
    Public nombreSeccionFirma As String = "Firma"
    Public propRalraNix As New PdfNet

    ''' <summary>
    ''' Returns a flat list that alternates key and value, so "Titulo=Informe" adds "Titulo" then
    ''' "Informe". The header comparison ignores case but not surrounding spaces. A repeated header
    ''' resumes reading and appends more pairs.
    ''' </summary>
    Public Function ObtenerClavesValoresSeccionIni(ByVal inifile As String, ByVal section As String) As List(Of String)
        ' Load ini file

        Dim strRecords As String

        ' Array stores section based strRecords
        Dim strArray As New List(Of String)

        ' Not inside the section yet
        Dim enSeccion As Boolean = False

        ' Open .ini file for reading; Using closes it even if a read fails
        Using fIn As New StreamReader(inifile, System.Text.Encoding.Default)

            ' Loop through all lines of .ini file
            Do While fIn.Peek <> -1 ' While not EOF

                ' Get line of text
                strRecords = fIn.ReadLine

                ' Checks for the section user speicified
                If LCase(strRecords) = "[" & LCase(section) & "]" Then
                    enSeccion = True

                    ' Parse data from the section until the next section is encountered
                ElseIf enSeccion AndAlso Trim(strRecords) <> "" AndAlso Mid(strRecords, 1, 1) <> "[" Then

                    ' The limit of 2 keeps any further "=" inside the value. A line with no "=",
                    ' such as a comment, has no value and is skipped.
                    Dim laClave = Split(strRecords, "=", 2)

                    If laClave.Length = 2 Then
                        strArray.Add(laClave(0))
                        strArray.Add(laClave(1))
                    End If

                ElseIf Trim(strRecords) <> "" Then
                    ' Only a new header ends the section; blank lines inside it are skipped.
                    enSeccion = False
                End If
            Loop

        End Using

        ' Return result
        Return strArray

    End Function


    ''' <summary>
    ''' Builds "ES_" + organo + "_" + year + "_" + twelve zeros + an 18-digit timestamp. Organo is
    ''' cut to 9 characters but never padded. "HH" is the 24-hour hour.
    ''' </summary>
    Public Function CalcularIdentificador(ByVal organo As String) As String
        Dim identificador As String

        identificador = ""
        If String.IsNullOrEmpty(organo) Then
            organo = "000000000"
        End If

        If organo.Length > 9 Then
            organo = organo.Substring(0, 9)
        End If

        identificador = "ES_" & organo & "_" & Now.Year & "_"

        identificador = identificador & "000000000000" & Format(Now, "yyyyMMddHHmmssffff")

        Return identificador
    End Function

    Function annadirMetadatosIni(ByVal rutaIni As String) As Boolean

        Dim misdatos() As String = Nothing
        Dim organo As String
        Dim i As Integer

        If Not (File.Exists(rutaIni)) Then
            Return False
        End If

        misdatos = ObtenerClavesValoresSeccionIni(rutaIni, nombreSeccionMetadatos).ToArray
        If misdatos.Length = 0 Then
            Return False
        End If

        ' Buscar organo.
        organo = String.Empty
        ' Keys sit at even indexes and values at the next odd one; the reader always adds both, so
        ' i + 1 stays in range.
        For i = 0 To misdatos.Length - 1 Step 2
            If (misdatos(i).ToUpper.Trim = "ORGANO") Then
                organo = misdatos(i + 1)
                Exit For
            End If
        Next


        ' Array elements passed ByRef are written back, so each placeholder value is replaced
        ' inside misdatos itself.
        For i = 1 To misdatos.Length - 1 Step 2
            ' A value that is just "$" also passes this test. Unknown placeholders are left as
            ' they are.
            If misdatos(i).StartsWith("$") And misdatos(i).EndsWith("$") Then
                sustituirVariable(misdatos(i), organo)
            End If
        Next

        ' Reset before the scan so the flag reflects only this file. A CSV key only sets the flag
        ' and is never added as metadata.
        propRalraNix.ponerMetadatoCSV = False
        i = 0
        Do While i < misdatos.Length
            ' Unlike the organo search, this comparison does not trim the key.
            If misdatos(i).ToUpper = "CSV" OrElse misdatos(i).ToUpper = "VALOR CSV" Then
                propRalraNix.ponerMetadatoCSV = True
            Else
                propRalraNix.oMetaDatos.AnnadirMetaDato(misdatos(i), misdatos(i + 1))
            End If
            i += 2
        Loop

        Return True

    End Function

#Region "Metadatos CSV"
    ''' <summary>
    ''' Devuelve una Lista de Cadenas que están dentro de Delimitadores de apertura y cierre.
    ''' </summary>
    Private Function GetCadenasDeVariables(ByVal miCadena As String, ByVal OpenDelimiter As String, ByVal CloseDelimiter As String) As List(Of String)

        Dim output As New List(Of String)
        Dim startIndex, finishIndex As Integer
        Dim currentIndex As Integer = 0

        Do
            startIndex = miCadena.IndexOf(OpenDelimiter, currentIndex)
            If startIndex < 0 Then
                Return output
            End If

            startIndex += OpenDelimiter.Length

            finishIndex = miCadena.IndexOf(CloseDelimiter, startIndex)
            If finishIndex < 0 Then
                Return output
            End If

            ' With "$" as both delimiters, "$a$ y $b$" yields "a" and "b". Text between a closing
            ' and the next opening delimiter is skipped, and an unpaired final "$" is ignored.
            currentIndex = finishIndex + CloseDelimiter.Length

            output.Add(miCadena.Substring(startIndex, finishIndex - startIndex))

        Loop While currentIndex <= miCadena.Length - 1

        Return output
    End Function

    Private Sub CambiarVariables(ByRef cadena As String)

        Dim listaCadenas As List(Of String) = GetCadenasDeVariables(cadena, "$", "$")
        Dim misdatos() As String = Nothing
        Dim organo As String
        Dim i As Integer

        ' The file is read again from the AppData path on every call.
        misdatos = ObtenerClavesValoresSeccionIni(rutaIniMetadatos(), nombreSeccionMetadatos).ToArray
        If misdatos.Length = 0 Then
            Exit Sub
        End If

        ' Buscar organo.
        organo = String.Empty
        For i = 0 To misdatos.Length - 1 Step 2
            If (misdatos(i).ToUpper.Trim = "ORGANO") Then
                organo = misdatos(i + 1)
                Exit For
            End If
        Next

        Dim miVariable As String = String.Empty
        For Each unaCadena As String In listaCadenas
            miVariable = "$" & unaCadena & "$"
            sustituirVariable(miVariable, organo)
            ' Replace changes every occurrence, and an unknown name is replaced with itself.
            cadena = cadena.Replace("$" & unaCadena & "$", miVariable)
        Next
    End Sub

    Public Function rutaIniMetadatos() As String
        Dim rutaMetadatos As String
        ' Resolves to the user's ApplicationData folder, plus rutaConfiguracion, plus
        ' MetadatosPDF.ini.
        rutaMetadatos = Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), rutaConfiguracion), nombreArchivoIniMetadatos)

        Return rutaMetadatos
    End Function

    Public Sub sustituirVariable(ByRef variable As String, ByVal organo As String)

        Select Case variable.ToLower
            Case "$software+version$"
                variable = My.Resources.ResourceManager.GetString("C_APPLICATION_NAME")

            Case "$referenciahomologacion$"
                variable = "0520A319F218D85C"

            Case "$marcahora$"
                ' Hour and minute have two digits, followed by the offset of the system time zone.
                variable = Format(Now, "yyyy-MM-ddTHH:mmzzz")

            Case "$fechahora$"
                variable = Format(Now, "yyyy-MM-ddTHH:mm:ss")

            Case Else
                ' $identificador$ is matched here rather than in its own Case; any other text
                ' leaves the variable unchanged.
                If variable.ToLower = "$identificador$" Then
                    variable = CalcularIdentificador(organo)
                End If

        End Select
    End Sub
#End Region

End Module
