Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports Xunit

' PdfNet's metadata module keeps shared state, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: a temp folder, a PKCS#12 file with its password and the certificate
''' with its key, and PDFs made with the same iTextSharp names that PdfNet uses.
''' </summary>
Public Module Entorno

    Public ReadOnly Carpeta As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Public Const Clave As String = "clave"
    Private pfx As X509Certificate2

    Public ReadOnly Property RutaPfx As String
        Get
            Return Path.Combine(Carpeta, "c.pfx")
        End Get
    End Property

    ''' <summary>A self-signed certificate with its key, made once by openssl as legacy PKCS#12.</summary>
    Public Function Certificado() As X509Certificate2
        If pfx Is Nothing Then
            pfx = Pkcs12("openssl req -x509 -newkey rsa:2048 -nodes -days 2 -subj /CN=Prueba -keyout k.pem -out c.pem && " &
                         "openssl pkcs12 -export -legacy -in c.pem -inkey k.pem -out c.pfx -passout pass:" & Clave, RutaPfx)
        End If
        Return pfx
    End Function

    ''' <summary>A PKCS#12 file whose key entry carries its chain, signer first and then its CA; returns the signer.</summary>
    Public Function CadenaPfx(ByVal nombre As String) As X509Certificate2
        Return Pkcs12("openssl req -x509 -newkey rsa:2048 -nodes -days 2 -subj /CN=CA -keyout ca.key -out ca.pem && " &
                      "openssl req -newkey rsa:2048 -nodes -subj /CN=Firmante -keyout f.key -out f.csr && " &
                      "openssl x509 -req -in f.csr -CA ca.pem -CAkey ca.key -CAcreateserial -days 2 -out f.pem && " &
                      "openssl pkcs12 -export -legacy -in f.pem -inkey f.key -certfile ca.pem -out " & nombre & " -passout pass:" & Clave,
                      Path.Combine(Carpeta, nombre))
    End Function

    ''' <summary>Runs the openssl commands that write the PKCS#12 file at ruta and loads its certificate.</summary>
    Private Function Pkcs12(ByVal ordenes As String, ByVal ruta As String) As X509Certificate2
        ' Mono cannot use an RSA key one of whose private parts starts with a zero byte, so such a
        ' key is made again.
        Do
            Ejecutar(ordenes)
            Dim cert As New X509Certificate2(ruta, Clave, X509KeyStorageFlags.Exportable)
            Dim p As RSAParameters = CType(cert.PrivateKey, RSA).ExportParameters(True)
            If Array.TrueForAll({p.D, p.DP, p.DQ, p.InverseQ}, Function(parte) parte(0) <> 0) Then Return cert
        Loop
    End Function

    ''' <summary>Runs the commands in the temp folder and returns what they print.</summary>
    Public Function Ejecutar(ByVal ordenes As String) As String
        Dim inicio As New ProcessStartInfo("sh", "-c ""(" & ordenes & ") > log 2>&1""")
        inicio.WorkingDirectory = Carpeta
        inicio.UseShellExecute = False
        Using p As Process = Process.Start(inicio)
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception(File.ReadAllText(Path.Combine(Carpeta, "log")))
        End Using
        Return File.ReadAllText(Path.Combine(Carpeta, "log"))
    End Function

    ''' <summary>Presses the certificate selection dialog's Aceptar or Cancelar from inside its modal loop.</summary>
    Public Sub Responder(ByVal aceptar As Boolean)
        Dim reloj As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler reloj.Tick, Sub()
                                   reloj.Stop()
                                   Dim dialogo As Windows.Forms.Form = Windows.Forms.Application.OpenForms(0)
                                   If aceptar Then dialogo.AcceptButton.PerformClick() Else dialogo.CancelButton.PerformClick()
                               End Sub
        reloj.Start()
    End Sub

    ''' <summary>A one-page PDF with a line of text and, if given, XMP metadata.</summary>
    Public Function CrearPdf(ByVal nombre As String, Optional ByVal xmp As String = Nothing) As String
        Dim ruta As String = Path.Combine(Carpeta, nombre)
        Using fs As New FileStream(ruta, FileMode.Create)
            Dim doc As New Document(PageSize.A4)
            Dim writer As PdfWriter = PdfWriter.GetInstance(doc, fs)
            doc.Open()
            If xmp IsNot Nothing Then writer.XmpMetadata = Text.Encoding.UTF8.GetBytes(xmp)
            doc.Add(New Paragraph("Documento de prueba"))
            doc.Close()
        End Using
        Return ruta
    End Function

    ''' <summary>PNG images of the given widths, each in a stream.</summary>
    Public Function Imagenes(ParamArray anchos() As Integer) As List(Of Stream)
        Dim lista As New List(Of Stream)
        For Each ancho As Integer In anchos
            Using bmp As New System.Drawing.Bitmap(ancho, 300)
                Dim ms As New MemoryStream()
                bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                lista.Add(ms)
            End Using
        Next
        Return lista
    End Function
End Module

''' <summary>The time-stamp authority stand-in of stubs/TsaServer, on a free port of 127.0.0.1.</summary>
Public Class ServidorTsa
    Implements IDisposable

    Private ReadOnly proceso As Process
    Public ReadOnly Url As String

    Public Sub New()
        Dim libre As New TcpListener(IPAddress.Loopback, 0)
        libre.Start()
        Dim puerto As Integer = CType(libre.LocalEndpoint, IPEndPoint).Port
        libre.Stop()
        Dim inicio As New ProcessStartInfo("mono", """" & Path.Combine(Path.GetDirectoryName(New Uri(GetType(ServidorTsa).Assembly.CodeBase).LocalPath), "TsaServer.exe") & """ " & puerto)
        inicio.UseShellExecute = False
        inicio.RedirectStandardOutput = True
        proceso = Process.Start(inicio)
        Url = "http://127.0.0.1:" & puerto & "/"
        If Not proceso.StandardOutput.ReadLine().StartsWith("listening") Then Throw New Exception("TsaServer no arranca")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        proceso.Kill()
    End Sub
End Class
