Imports System.Security.Cryptography
Imports System.IO
Imports System.Text

''' <summary>
''' Shared helpers; every string result is uppercase hex with two characters per byte, so SHA256
''' gives 64 characters and MD5 gives 32.
''' </summary>
Public Class CalcularValoresHash

    ''' <summary>
    ''' El algoritmo elegido
    ''' </summary>
    Public Enum Algorithm
        MD5
        SHA1
        SHA256
        SHA384
        SHA512
    End Enum

    ''' <summary>
    ''' Calcula el hash de una cadena
    ''' </summary>
    ''' <param name="cadena">La cadena con el mensaje</param>
    ''' <param name="alg">El algoritmo que se vaya a usar</param>
    ''' <returns>La huella digital en forma de cadena</returns>
    Public Shared Function HashString_Str(ByVal cadena As String, ByVal alg As CalcularValoresHash.Algorithm) As String
        Dim provider As HashAlgorithm = GetHashProvider(alg)
        ' The string is hashed as its UTF-8 bytes, which are the ASCII bytes for plain ASCII text.
        Dim binaryData As Byte() = Encoding.UTF8.GetBytes(cadena)
        Dim rawHash As Byte() = provider.ComputeHash(binaryData)
        Dim hash As String = ArrayToString(rawHash)
        Return hash
    End Function

    ''' <summary>
    ''' Calcula el hash de un array de bytes
    ''' </summary>
    ''' <param name="entrada">El origen de los datos</param>
    ''' <param name="alg">El algoritmo que se vaya a usar</param>
    ''' <returns>El hash en forma de cadena</returns>
    Public Shared Function HashByteArray_Str(ByVal entrada As Byte(), ByVal alg As CalcularValoresHash.Algorithm) As String
        Dim provider As HashAlgorithm = GetHashProvider(alg)
        Dim rawHash As Byte() = provider.ComputeHash(entrada)
        Dim hash As String = ArrayToString(rawHash)
        Return hash
    End Function

    ''' <summary>
    ''' Calcula el hash de un archivo
    ''' </summary>
    ''' <param name="filename">La ruta al archivo</param>
    ''' <param name="alg">El algoritmo que se vaya usar</param>
    ''' <returns>Un hash en forma de cadena</returns>
    Public Shared Function HashArchivo_Str(ByVal filename As String, ByVal alg As CalcularValoresHash.Algorithm) As String
        ' Any failure, such as a missing file, denied access or an unknown algorithm, is swallowed
        ' here, and the caller only sees an empty string.
        Try
            Dim provider As HashAlgorithm = GetHashProvider(alg)
            Dim fileStream As New FileStream(filename, FileMode.Open, FileAccess.Read)
            Dim rawHash As Byte() = provider.ComputeHash(fileStream)
            Dim hash As String = ArrayToString(rawHash)
            fileStream.Close()
            Return hash
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Calcula el hash de una cadena
    ''' </summary>
    ''' <param name="cadena">La cadena con el mensaje</param>
    ''' <param name="alg">El algoritmo que se vaya a usar</param>
    ''' <returns>La huella digital en forma de array de bytes</returns>
    Public Shared Function HashString_B(ByVal cadena As String, ByVal alg As CalcularValoresHash.Algorithm) As Byte()
        Dim provider As HashAlgorithm = GetHashProvider(alg)
        Dim binaryData As Byte() = Encoding.UTF8.GetBytes(cadena)
        Dim rawHash As Byte() = provider.ComputeHash(binaryData)
        Return rawHash
    End Function

    ''' <summary>
    ''' Calcula el hash de un archivo
    ''' </summary>
    ''' <param name="filename">La ruta al archivo</param>
    ''' <param name="alg">El algoritmo que se vaya usar</param>
    ''' <returns>Un hash en forma de array de bytes</returns>
    Public Shared Function HashArchivo_B(ByVal filename As String, ByVal alg As CalcularValoresHash.Algorithm) As Byte()
        ' Same error handling as HashArchivo_Str, but failure returns Nothing instead of an empty
        ' string.
        Try
            Dim provider As HashAlgorithm = GetHashProvider(alg)
            Dim fileStream As New FileStream(filename, FileMode.Open, FileAccess.Read)
            Dim rawHash As Byte() = provider.ComputeHash(fileStream)
            fileStream.Close()
            Return rawHash
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Devuelve un array de bytes en forma de cadena
    ''' </summary>
    ''' <param name="byteArray">El array de bytes en cuestión</param>
    ''' <returns>Una cadena con su contenido</returns>
    Private Shared Function ArrayToString(ByVal byteArray As Byte()) As String
        Dim resultsBuilder As New StringBuilder(byteArray.Length)
        For Each b As Byte In byteArray
            ' "X2" pads to two digits, so byte 10 becomes "0A" and the output length is always
            ' twice the byte count.
            resultsBuilder.Append(b.ToString("X2"))
        Next
        Return resultsBuilder.ToString()
    End Function

    ''' <summary>
    ''' Devuelve el proveedor especificado de cálculo de hashes
    ''' </summary>
    ''' <param name="alg">El algoritmo elegido</param>
    ''' <returns>Un objeto capaz de calcular hashes</returns>
    Private Shared Function GetHashProvider(ByVal alg As CalcularValoresHash.Algorithm) As HashAlgorithm
        ' A new provider is built on every call, so no instance is shared between callers or
        ' threads.
        Select Case alg
            Case Algorithm.MD5
                Return New MD5CryptoServiceProvider()
            Case Algorithm.SHA1
                Return New SHA1Managed()
            Case Algorithm.SHA256
                Return New SHA256Managed()
            Case Algorithm.SHA384
                Return New SHA384Managed()
            Case Algorithm.SHA512
                Return New SHA512Managed()

            Case Else
                ' Reached only for values cast outside the enum. The file functions catch this
                ' exception, while the string and byte functions let it propagate.
                Throw New Exception("Invalid Provider.")
        End Select
    End Function

End Class
