' Cliente RFC 3161: pide a una autoridad de sellado de tiempo (TSA) el sello de un hash SHA-1
' y devuelve el TimeStampToken (un ContentInfo CMS) codificado. Lo usa TSASign.
Imports System.IO
Imports System.Net
Imports System.Text
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.Tsp

Namespace Global.Validaciones

    Public Class X509Utils

        ''' <summary>
        ''' Pide a la TSA de la url un sello de tiempo para el hash (SHA-1) dado.
        ''' </summary>
        ''' <param name="url">La url de la TSA</param>
        ''' <param name="user">El usuario (autenticacion basica); vacio o Nothing si no hace falta</param>
        ''' <param name="password">La contrasenna del usuario</param>
        ''' <param name="hash">El hash SHA-1 que se sella</param>
        ''' <returns>El TimeStampToken codificado</returns>
        Public Shared Function GetTimestampToken(ByVal url As String, ByVal user As String, ByVal password As String, ByVal hash As Byte()) As Byte()
            Dim reqGen As New TimeStampRequestGenerator()
            reqGen.SetCertReq(True)
            Dim nonce As New BigInteger(64, New SecureRandom())
            Dim request As TimeStampRequest = reqGen.Generate(TspAlgorithms.Sha1, hash, nonce)
            Dim body As Byte() = request.GetEncoded()

            Dim http As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            http.Method = "POST"
            http.ContentType = "application/timestamp-query"
            http.ContentLength = body.Length
            If Not String.IsNullOrEmpty(user) Then
                Dim credenciales As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(user & ":" & password))
                http.Headers.Add("Authorization", "Basic " & credenciales)
            End If
            Using s As Stream = http.GetRequestStream()
                s.Write(body, 0, body.Length)
            End Using

            Dim respuesta As Byte()
            Using resp As WebResponse = http.GetResponse(), rs As Stream = resp.GetResponseStream(), ms As New MemoryStream()
                rs.CopyTo(ms)
                respuesta = ms.ToArray()
            End Using

            Dim response As New TimeStampResponse(respuesta)
            ' Comprueba que el sello responde a esta peticion (hash, nonce, certificado)
            response.Validate(request)
            If response.TimeStampToken Is Nothing Then
                Throw New TspException("La TSA no ha concedido el sello (estado " & response.Status & "): " & response.GetStatusString())
            End If
            Return response.TimeStampToken.GetEncoded()
        End Function

    End Class

End Namespace
