Imports System.IO

''' <summary>
''' Plays the caller: signs, verifies, extracts, encrypts and decrypts the bytes of a file with
''' the certificate of the given serial number from the user's store, or of the one chosen in the
''' selection dialog when no serial number is given, printing each status code.
''' </summary>
Module Program

    Private Sub Mostrar(ByVal paso As String, ByVal codigo As Integer, ByVal salida() As Byte)
        Console.WriteLine(paso & ": " & codigo & " (" & CertificarDoc.CasoError(codigo) & ")" &
                          If(salida IsNot Nothing, ", " & salida.Length & " bytes", ""))
    End Sub

    Function Main(ByVal args() As String) As Integer
        If args.Length <> 1 AndAlso args.Length <> 2 Then
            Console.WriteLine("Uso: SoltaNor.Example.exe <archivo> [<número de serie del certificado>]")
            Return 1
        End If

        ' With no serial number, the certificate is chosen in SeleccionarCertificado's dialog.
        Dim serie As String = If(args.Length = 2, args(1), Nothing)
        If serie Is Nothing Then
            Dim codigo As Integer = CertificarDoc.SeleccionarCertificado(serie)
            Console.WriteLine("SeleccionarCertificado: " & codigo & " (" & CertificarDoc.CasoError(codigo) & "), serie " & serie)
        End If

        Dim datos() As Byte = File.ReadAllBytes(args(0))
        Dim firmado() As Byte = Nothing, extraido() As Byte = Nothing, cifrado() As Byte = Nothing, descifrado() As Byte = Nothing
        Dim correcta As Boolean = False

        Mostrar("FirmarDatos", CertificarDoc.FirmarDatos(serie, datos, firmado), firmado)
        Mostrar("VerificarFirma", CertificarDoc.VerificarFirma(firmado, correcta), Nothing)
        Console.WriteLine("  Correcta: " & correcta)
        Mostrar("ExtraerDatosFirmados", CertificarDoc.ExtraerDatosFirmados(firmado, extraido), extraido)
        Mostrar("EncriptarDatos", CertificarDoc.EncriptarDatos(serie, datos, cifrado), cifrado)
        Mostrar("DesEncriptarDatos", CertificarDoc.DesEncriptarDatos(cifrado, descifrado), descifrado)
        Return 0
    End Function

End Module
