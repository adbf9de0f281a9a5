Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' A Mono user store of the tests' own, in a temp folder, holding one fresh self-signed
''' certificate with its private key, trusted as a root so that the chain checks pass.
''' </summary>
Public Class AlmacenPropio
    Implements IDisposable

    Public ReadOnly Carpeta As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly Cert As X509Certificate2

    Public Sub New()
        Directory.CreateDirectory(Carpeta)
        ' Mono fixes the user store's folder on its first use, so it must point here before.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Carpeta)
        ' Mono's key store cannot load an RSA key one of whose private parts starts with a zero
        ' byte ("Incomplete private key - missing CRT."), so such a key is made again.
        Do
            Ejecutar("openssl req -x509 -newkey rsa:2048 -nodes -days 2 -subj /CN=Prueba -keyout k.pem -out c.pem && " &
                     "openssl pkcs12 -export -legacy -in c.pem -inkey k.pem -out c.pfx -passout pass:clave")
        Loop Until ClaveValida()
        Ejecutar("openssl x509 -in c.pem -outform DER -out c.cer && certmgr -add -c My c.cer && " &
                 "certmgr -importKey -c -p clave My c.pfx && cert-sync --user c.pem")
        Cert = New X509Certificate2(Path.Combine(Carpeta, "c.pfx"), "clave")
    End Sub

    Private Function ClaveValida() As Boolean
        Dim pfx As New X509Certificate2(Path.Combine(Carpeta, "c.pfx"), "clave", X509KeyStorageFlags.Exportable)
        Dim clave As RSAParameters = CType(pfx.PrivateKey, RSA).ExportParameters(True)
        Return Array.TrueForAll({clave.D, clave.DP, clave.DQ, clave.InverseQ}, Function(parte) parte(0) <> 0)
    End Function

    Private Sub Ejecutar(ByVal ordenes As String)
        Dim inicio As New ProcessStartInfo("sh", "-c ""(" & ordenes & ") > log 2>&1""")
        inicio.WorkingDirectory = Carpeta
        inicio.UseShellExecute = False
        inicio.EnvironmentVariables("XDG_CONFIG_HOME") = Carpeta
        Using p As Process = Process.Start(inicio)
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception(File.ReadAllText(Path.Combine(Carpeta, "log")))
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Carpeta, True)
    End Sub
End Class
