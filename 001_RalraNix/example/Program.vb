Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports iTextSharp.text.pdf
Imports RalraNix

''' <summary>
''' Plays the caller: hashes a PDF, reads its metadata, signs it with a time-stamp from the TSA at
''' the given URL (the certificate and key come from a PKCS#12 file), and shows that the licensed
''' PdfNet.firmarPDF answers the licence refusal.
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        If args.Length <> 4 Then
            Console.WriteLine("Uso: RalraNix.Example.exe <archivo.pdf> <certificado.pfx> <contraseña> <url de la TSA>")
            Return 1
        End If
        Dim ruta As String = args(0), pfx As String = args(1), pwd As String = args(2), tsaUrl As String = args(3)
        Dim pdf As New PdfNet()

        Console.WriteLine("SHA-256: " & CalcularValoresHash.HashArchivo_Str(ruta, CalcularValoresHash.Algorithm.SHA256))

        Dim metadatos As Hashtable = Nothing
        Console.WriteLine("LeerMetadatos: " & pdf.LeerMetadatos(ruta, metadatos))
        If metadatos IsNot Nothing Then
            For Each entrada As DictionaryEntry In metadatos
                Console.WriteLine("  " & CStr(entrada.Key) & " = " & CStr(entrada.Value))
            Next
        End If

        Dim firmado As String = Path.ChangeExtension(ruta, ".firmado.pdf")
        Dim certificado As New X509Certificate2(pfx, pwd, X509KeyStorageFlags.Exportable)
        Dim lector As New PdfReader(ruta)
        TSASign.SignHashed(certificado, lector, firmado, "Prueba", "Madrid", tsaUrl, "", "")
        lector.Close()
        lector = New PdfReader(firmado)
        Console.WriteLine("SignHashed: " & firmado & ", firmas: " & lector.AcroFields.GetSignatureNames().Count)
        lector.Close()

        pdf.ValidarLicencia(1, 1, 1, "RalraNix.Example")
        pdf.ProgLlamante = "RalraNix.Example"
        Dim codigo As Integer = pdf.firmarPDF(ruta, pfx, pwd)
        Console.WriteLine("firmarPDF: " & codigo & " (" & pdf.CasoError(codigo) & ")")
        Return 0
    End Function

End Module
