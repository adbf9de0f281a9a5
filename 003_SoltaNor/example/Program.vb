Imports System.IO

''' <summary>
''' Plays the caller: signs, verifies, extracts, encrypts and decrypts the bytes of a file with
''' the certificate of the given serial number from the user's store, printing each status code.
''' </summary>
Module Program

    Private Sub Mostrar(ByVal paso As String, ByVal codigo As Integer, ByVal salida() As Byte)
        Console.WriteLine(paso & ": " & codigo & " (" & CertificarDoc.CasoError(codigo) & ")" &
                          If(salida IsNot Nothing, ", " & salida.Length & " bytes", ""))
    End Sub

    Function Main(ByVal args() As String) As Integer
        If args.Length <> 2 Then
            Console.WriteLine("Uso: SoltaNor.Example.exe <archivo> <número de serie del certificado>")
            Return 1
        End If

        Dim datos() As Byte = File.ReadAllBytes(args(0))
        Dim firmado() As Byte = Nothing, extraido() As Byte = Nothing, cifrado() As Byte = Nothing, descifrado() As Byte = Nothing
        Dim correcta As Boolean = False

        Mostrar("FirmarDatos", CertificarDoc.FirmarDatos(args(1), datos, firmado), firmado)
        Mostrar("VerificarFirma", CertificarDoc.VerificarFirma(firmado, correcta), Nothing)
        Console.WriteLine("  Correcta: " & correcta)
        Mostrar("ExtraerDatosFirmados", CertificarDoc.ExtraerDatosFirmados(firmado, extraido), extraido)
        Mostrar("EncriptarDatos", CertificarDoc.EncriptarDatos(args(1), datos, cifrado), cifrado)
        Mostrar("DesEncriptarDatos", CertificarDoc.DesEncriptarDatos(cifrado, descifrado), descifrado)
        Return 0
    End Function

End Module
