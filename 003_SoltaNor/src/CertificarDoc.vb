Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Pkcs


Public Module CertificarDoc

    ' Matriz con casos de Validación del Certificado
    Private szEx As String
    ''' <summary>
    ''' Each message's index is the status code the public functions return: 0 success, 1 empty
    ''' store, 2 certificate not found, 3 signature check failed.
    ''' </summary>
    Private Excepciones() As String = { _
        "OK" _
        , "El almacén de certificados está vacío" _
        , "No se ha encontrado el certificado especificado" _
        , "No se ha podido comprobar la firma" _
    }

    ''' <summary>
    ''' Code 500 returns the stored exception text; any other code outside 0 to 3 throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Public Function CasoError(ByVal indice As Integer) As String
        If indice = 500 Then
            CasoError = szEx
            Exit Function
        End If
        CasoError = Excepciones(indice)
    End Function

    Public Function SeleccionarCertificado(ByRef SerieCertificado As String) As Integer
        Dim objCertificado As X509Certificate2
        Dim objAlmacen As X509Store
        Try
            ' The parameterless store is the current user's personal store, the same one
            ' BuscarCertificado searches.
            objAlmacen = New X509Store
            objAlmacen.Open(OpenFlags.ReadOnly)
            ' Comprobar cuántos certificados contiene
            ' el almacén seleccionado
            If objAlmacen.Certificates.Count = 0 Then
                ' Finally still runs, so the store is closed on this early return too.
                Return 1
            End If
            'Crear una coleccion temporal de certificados
            Dim colCertSeleccionados As X509Certificate2Collection
            'Seleccionar un certificada de la coleccion de certificados
            colCertSeleccionados = X509Certificate2UI.SelectFromCollection( _
                                            objAlmacen.Certificates, _
                                            "Certificados", _
                                            "Seleccione un certificado", _
                                            X509SelectionFlag.SingleSelection)
            'Devolver el certificado seleccionado
            objCertificado = colCertSeleccionados(0)
            ' Devolver información del certificado seleccionado
            SerieCertificado = objCertificado.SerialNumber
        Catch ex As Exception
            szEx = ex.Message
            Return 500
        Finally
            objAlmacen.Close()
        End Try
        Return 0
    End Function

    Public Function EncriptarDatos(ByVal SerieCertificado As String _
                        , ByVal flujoEntrada() As Byte _
                        , ByRef flujoSalida() As Byte) As Integer

        Dim objCertificado As X509Certificate2
        Dim objInfoContenido As ContentInfo
        Try
            'Comprobar existencia del certificado
            objCertificado = BuscarCertificado(SerieCertificado)
            If objCertificado Is Nothing Then
                Return 2
            End If
            'Obtener datos objetivo
            objInfoContenido = New ContentInfo(flujoEntrada)
            'Objeto para gestionar el destinatario cifrado
            Dim objDestinatario As New CmsRecipient(objCertificado)
            'Objeto para el cifrado
            Dim objEnvelopedCms As New EnvelopedCms(objInfoContenido)
            'Cifrar los datos
            objEnvelopedCms.Encrypt(objDestinatario)
            'Obtener el flujo de salida encriptado
            flujoSalida = objEnvelopedCms.Encode()
        Catch ex As Exception
            szEx = ex.Message
            Return 500
        End Try
        Return 0
    End Function

    Public Function DesEncriptarDatos(ByVal flujoEntrada() As Byte _
                            , ByRef flujoSalida() As Byte) As Integer
        Dim objEnvelopedCms As EnvelopedCms
        Try
            'Crear el objeto de desencriptar
            objEnvelopedCms = New EnvelopedCms

            'Decodificar el flujo de entrada
            objEnvelopedCms.Decode(flujoEntrada)

            'Desencriptar información contenida en el flujo con la clave
            'privada del destinatario, buscada en el almacén personal del
            'usuario actual, que se cierra después
            Using objAlmacen As New X509Store(StoreName.My, StoreLocation.CurrentUser)
                objAlmacen.Open(OpenFlags.ReadOnly)
                objEnvelopedCms.Decrypt(objEnvelopedCms.RecipientInfos(0), objAlmacen.Certificates)
            End Using

            'Tomar la información de contenido de flujo de salida
            flujoSalida = objEnvelopedCms.ContentInfo.Content

        Catch ex As Exception
            szEx = ex.Message
            Return 500
        End Try
        Return 0
    End Function

    Public Function FirmarDatos(ByVal SerieCertificado As String _
                        , ByVal flujoEntrada() As Byte _
                        , ByRef flujoSalida() As Byte) As Integer

        Dim objCertificado As X509Certificate2
        Dim objInfoContenido As ContentInfo
        Try
            'Comprobar existencia del certificado
            objCertificado = BuscarCertificado(SerieCertificado)
            If objCertificado Is Nothing Then
                Return 2
            End If
            'Obtener datos de la información de contenido
            objInfoContenido = New ContentInfo(flujoEntrada)
            'Objeto para el firmado
            Dim objSignedCms As New SignedCms(objInfoContenido)
            'Objeto para gestionar la firma añadiendo el certificado de firma
            Dim objCmsFirmador As New CmsSigner(objCertificado)
            ' Firmar los datos 
            objSignedCms.ComputeSignature(objCmsFirmador)

            'Obtener el flujo de salida firmado
            flujoSalida = objSignedCms.Encode()
        Catch ex As Exception
            szEx = ex.Message
            Return 500
        End Try
        Return 0
    End Function

    Public Function VerificarFirma(ByVal flujoEntrada() As Byte _
                        , ByRef Correcta As Boolean) As Integer
        Dim objSignedCms As SignedCms
        Try
            objSignedCms = New SignedCms()
            ' Decodificar el mensaje.
            objSignedCms.Decode(flujoEntrada)
            ' Comprobamos que se ha firmado con un certificado válido 
            'cuya cadena de confianza llega hasta un certificado raíz
            'de confianza
            objSignedCms.CheckSignature(False)
        Catch ex As CryptographicException
            Correcta = False
            Return 0
        Catch ex As Exception
            szEx = ex.Message
            Return 500
        End Try
        ' Correcta is only assigned on the 0 paths; on code 500 it keeps the caller's value.
        Correcta = True
        Return 0
    End Function

    Public Function ExtraerDatosFirmados(ByVal flujoEntrada() As Byte _
                            , ByRef flujoSalida() As Byte) As Integer
        Dim objSignedCms As SignedCms
        Try
            'Objeto SignedCms para usar en la verificación
            objSignedCms = New SignedCms()
            ' Decodificar el flujo de entrada.
            objSignedCms.Decode(flujoEntrada)
            'Verificación de la firma
            Try
                objSignedCms.CheckSignature(False)
            Catch ex As CryptographicException
                Return 3
            End Try
            'Capturar sólo la información objetivo de la firma
            flujoSalida = objSignedCms.ContentInfo.Content()
        Catch ex As Exception
            szEx = ex.Message
            Return 500
        End Try
        Return 0
    End Function

    Private Function BuscarCertificado(ByVal numSerie As String) As X509Certificate2
        Dim objCertificados As X509Certificate2Collection
        Dim objAlmacen As X509Store
        Try
            'Crear el almacén utilizando nombre, tienda y 
            'ubicación predeterminados
            objAlmacen = New X509Store _
                        (StoreName.My, StoreLocation.CurrentUser)
            'Abrir el almacén de certificados e indicar que es de 
            'solo lectura
            objAlmacen.Open(OpenFlags.ReadOnly)

            ' Crear una colección con los certificados obtenidos
            objCertificados = objAlmacen.Certificates.Find _
                        (X509FindType.FindBySerialNumber, numSerie, True)

            If objCertificados.Count > 0 Then
                ' Duplicate serial numbers resolve to whichever match the store lists first.
                Return objCertificados(0) ' El primero de la lista
            End If

        Catch ex As Exception
            szEx = ex.Message
        Finally
            objAlmacen.Close()
        End Try
        Return Nothing
    End Function

End Module
