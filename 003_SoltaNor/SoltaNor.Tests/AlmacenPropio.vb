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
    ''' <summary>Another self-signed certificate with its key, neither in the store nor trusted.</summary>
    Public ReadOnly Ajeno As X509Certificate2

    Public Sub New()
        Directory.CreateDirectory(Carpeta)
        ' Mono fixes the user store's folder on its first use, so it must point here before.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Carpeta)
        ' Mono's key store cannot load an RSA key one of whose private parts starts with a zero
        ' byte ("Incomplete private key - missing CRT."), so such a key is made again.
        Cert = Crear("c")
        Ejecutar("openssl x509 -in c.pem -outform DER -out c.cer && certmgr -add -c My c.cer && " &
                 "certmgr -importKey -c -p clave My c.pfx && cert-sync --user c.pem")
        Ajeno = Crear("a")
    End Sub

    Private Function Crear(ByVal nombre As String) As X509Certificate2
        Do
            Ejecutar(String.Format("openssl req -x509 -newkey rsa:2048 -nodes -days 2 -subj /CN=Prueba -keyout {0}.key -out {0}.pem && " &
                     "openssl pkcs12 -export -legacy -in {0}.pem -inkey {0}.key -out {0}.pfx -passout pass:clave", nombre))
            Dim pfx As New X509Certificate2(Path.Combine(Carpeta, nombre & ".pfx"), "clave", X509KeyStorageFlags.Exportable)
            Dim clave As RSAParameters = CType(pfx.PrivateKey, RSA).ExportParameters(True)
            If Array.TrueForAll({clave.D, clave.DP, clave.DQ, clave.InverseQ}, Function(parte) parte(0) <> 0) Then Return pfx
        Loop
    End Function

    ''' <summary>
    ''' Mono's New X509Store() opens the store "MY", another folder than My: link them, as the
    ''' README says.
    ''' </summary>
    Public Sub EnlazarMY()
        Ejecutar("rm -rf .mono/certs/MY && ln -s My .mono/certs/MY")
    End Sub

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
