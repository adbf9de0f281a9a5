Imports System.IO.File
Imports System.Security.Cryptography.X509Certificates
Imports itextsharp.text.pdf
Imports System.Security
Imports System.Windows.Forms
Imports FreeImageAPI
Imports FreeImageAPI.Metadata
Imports System.Runtime.InteropServices
Imports itextsharp
Imports itextsharp.text
Imports Org.BouncyCastle.Pkcs


<ComClass("5D19D67B-6F36-499a-9BFA-9734EFAEC62E", "C5918CA4-1C3A-4d10-A4E6-9F642BD4202D", "A63B2D8C-7CFA-4108-A04E-2C56A0A42578")> _
Partial Public Class PdfNet

    ''' <summary>
    ''' Inches per metre, so 1 m is about 39.37 in.
    ''' </summary>
    Private Const C_PULGADAXMETRO As Double = 39.37
    ''' <summary>
    ''' Centimetres per inch.
    ''' </summary>
    Private Const C_CMXPULGADA As Double = 2.54
    ''' <summary>
    ''' Title under which the document and certificate hash is stored as a metadata value.
    ''' </summary>
    Private Const C_TituloMetadatoCSV As String = "Valor CSV"

    ''' <summary>
    ''' Permite realizar el control de licenciamiento del componente
    ''' </summary>
    ''' <remarks></remarks>
    Public Property LicControl() As PdfNetLicControlador = New PdfNetLicControlador()


    ''' <summary>
    ''' Última excepción generada, de esta manera podemos llegar a extender la información del error en opciones generales de localización
    ''' </summary>
    ''' <remarks></remarks>
    Private m_UltimaExcepcion As String
    ''' <summary>
    ''' Colección de excepciones asociadas a números de error
    ''' </summary>
    ''' <remarks></remarks>
    Private Excepciones() As String = {"Exito", _
                                       "La ruta del pdf es inaccesible, se le ha asignado un archivo temporal", _
                                       "El fichero pdf generado no es del todo correcto", _
                                       "No existe Fichero de entrada", _
                                       "No se ha encontrado el certificado", _
                                       "No se ha podido firmar el PDF", _
                                       "No se ha introducido palabras clave", _
                                       "El fichero de entrada no es un documento PDF adecuado o bien formado", _
                                       "El fichero contiene una firma eléctronica, por tanto, no se puede modificar", _
                                       "No se ha localizado el certificado en el equipo", _
                                       "No se tiene licencia correcta", _
                                       "No se ha podido establecer la conexión con el servidor de sellado de tiempo, el PDF no se ha firmado"}
    ''' <summary>
    ''' Metadatos del documento
    ''' </summary>
    ''' <remarks></remarks>
    Private m_oMetaDatos As New CMetaDatos
    ''' <summary>
    ''' Palabras clave del documento
    ''' </summary>
    ''' <remarks></remarks>
    Private m_PalabrasClave As String
    ''' <summary>
    ''' Indica si la aplicación en ejecución esta debidamente validada 
    ''' </summary>
    ''' <remarks></remarks>
    Private validado As Boolean = False

#Region "Datos asociados con la firma electrónica"
    Private m_RazondeFirma As String = "Factura Certificada"
    Private m_Localizacion As String = "España"

    ''' <summary>
    ''' Default address of the timestamp service. It is only meant to be contacted when
    ''' m_usarSelladoTiempo is True.
    ''' </summary>
    Private m_WebSelladoTiempo As String = "http://timestamp.ermis.gov.gr/TSS/HttpTspServer"
    Private m_UsuarioSelladoTiempo As String = String.Empty
    Private m_PasswordSelladoTiempo As String = String.Empty
    Private m_usarSelladoTiempo As Boolean = False

    ''' <summary>
    ''' Si es True se pone como metadato el valor Hash SHA-256 del documento original concatenado con el Hash del certificado utilizado
    ''' </summary>
    ''' <remarks></remarks>
    Private m_ponerMetadatoCSV As Boolean = False

#Region "Firma visible, propiedades del rectángulo"
    ''' <summary>
    ''' The rectangle is given by its lower-left and upper-right corners in inches and converted to
    ''' points before use. The defaults describe a box about 2.08 by 0.69 inches at the page origin.
    ''' </summary>
    Private _XInferiorIzquierdaRectanguloFirmaVisibleEnPulgadas As Single = 0.0F
    Private _YInferiorIzquierdaRectanguloFirmaVisibleEnPulgadas As Single = 0.0F
    Private _XSuperiorDerechaRectanguloFirmaVisibleEnPulgadas As Single = 2.083F
    Private _YSuperiorDerechaRectanguloFirmaVisibleEnPulgadas As Single = 0.694F
    Private m_RotarRectanguloFirmaVisible As Boolean = False
    Private _AnguloRotacionRectanguloFirmaVisible As EnumAnguloRotacion = EnumAnguloRotacion.Grados0
    ''' <summary>
    ''' Page numbers start at 1, matching iTextSharp page numbering.
    ''' </summary>
    Private _NumeroPaginaFirmaVisible As Integer = 1

    Private m_OcultarIconoValidacionFirmaVisible As Boolean = False
    Private m_MostrarTextoPersonalizadoFirmaVisible As Boolean = False
    Private m_TextoPersonalizadoFirmaVisible As String = String.Empty
#End Region

#Region "Más Metadatos del documento"
    Private m_IncluirInformacionFirmaTodasPaginas As Boolean = False
#End Region

#End Region

    ''' <summary>
    ''' Parámetro de entrada , propósito de licenciamiento
    ''' </summary>
    ''' <remarks>Mandatorio</remarks>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public WriteOnly Property ProgLlamante() As String
        Set(ByVal Value As String)
                Try
                    ' The licence object is created late-bound by its ProgID. Its members below
                    ' are resolved at run time, so a misspelt member only fails when it is called.
                    Dim ValidarLic As Object = CreateObject("NotarLicenciaVb.ClsLicenciavb")

                    ValidarLic.mTipoProgramaLlamante = Value

                    ' When the key check fails, the user is asked for a key and validado is left
                    ' as it was. A failure here does not reset a licence already granted by
                    ' ValidarLicencia.
                    If ValidarLic.validarContraClave <> True Then
                        ValidarLic.SolicitarClave()
                        Exit Property
                    End If

                    Me.validado = True       'todas las propiedades y funciones se inhabilitan a no ser que se ponga una clave

                    'Lanzar una excepción aquí sería más controlable
                    ValidarLic = Nothing
                Catch ex As Exception
                    ' Errors from the licence component are shown in a message box instead of
                    ' being thrown. The COM caller therefore only sees their effect through
                    ' validado.
                    MessageBox.Show(ex.Message)
                End Try
        End Set
    End Property
    ''' <summary>
    ''' Parámetro de entrada , indica la versión actual de licencia
    ''' </summary>
    ''' <remarks>Mandatorio</remarks>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub ValidarLicencia(ByVal VersionId As Integer, _
                                ByVal MayorVersion As Integer, _
                                ByVal ModeId As Integer, _
                                ByVal ProgramName As String)
        ' This overwrites validado with the result of the check, so a failed check also withdraws
        ' a licence granted earlier.
        Me.validado = Me.LicControl.Comprobar(VersionId, MayorVersion, ModeId, ProgramName)
    End Sub
    ''' <summary>
    ''' Palabras clave
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Property PalabrasClave() As String
        Get
            Return m_PalabrasClave
        End Get
        Set(ByVal Value As String)
            m_PalabrasClave = Value
        End Set
    End Property
    ''' <summary>
    ''' Metadatos del documento
    ''' </summary>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Property oMetaDatos() As CMetaDatos
        Get
            Return m_oMetaDatos
        End Get
        Set(ByVal Value As CMetaDatos)
            m_oMetaDatos = Value
        End Set
    End Property

#Region "Métodos y Propiedades asociados con la firma electrónica del Pdf"
    ''' <summary>
    ''' Permite introducir o recuperar una razón de firma
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property RazondeFirma() As String
        Get
            Return m_RazondeFirma
        End Get
        Set(ByVal Value As String)
            m_RazondeFirma = Value
        End Set
    End Property

    ''' <summary>
    ''' Permite introducir o recuperar la localización en la que se realiza la firma del documento
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Localizacion() As String
        Get
            Return m_Localizacion
        End Get
        Set(ByVal Value As String)
            m_Localizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Dirección web a utilizar para obtener un sellado de tiempo electrónico -TSA-
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property WebSelladoTiempo() As String
        Get
            Return m_WebSelladoTiempo
        End Get
        Set(ByVal Value As String)
            m_WebSelladoTiempo = Value
        End Set
    End Property

    Public Property UsuarioSelladoTiempo() As String
        Get
            Return m_UsuarioSelladoTiempo
        End Get
        Set(ByVal Value As String)
            m_UsuarioSelladoTiempo = Value
        End Set
    End Property
    Public Property PasswordSelladoTiempo() As String
        Get
            ' The field holds the shifted form, and this getter returns the text as it was
            ' originally set. A Nothing that was set comes back as an empty string.
            Return obtenerPassword(m_PasswordSelladoTiempo)
        End Get
        Set(ByVal Value As String)
            ' A Nothing password is stored as an empty string, so the For Each loop below always
            ' has a string to walk.
            If (Value Is Nothing) Then
                Value = String.Empty
            End If
            Dim passwordCodificado As String = String.Empty
            'Redistribución de caracteres
            Dim PosEncriptacion As Integer = 0     'hasta nueve
            ' Each character is shifted by an offset picked from a cycle of ten, by its position
            ' in the text, so the 11th character reuses the offset of the 1st. For "abc" the
            ' stored text is "pct": 'a'+15, 'b'+1, 'c'+17.
            For Each item As Char In Value
                If PosEncriptacion = 10 Then
                    'Empezamos a rotar
                    PosEncriptacion = 0
                End If
                Select Case PosEncriptacion
                    Case 0
                        passwordCodificado = passwordCodificado & Chr(Asc(item) + 15)
                    Case 1
                        passwordCodificado = passwordCodificado & Chr(Asc(item) + 1)
                    Case 2
                        passwordCodificado = passwordCodificado & Chr(Asc(item) + 17)
                    Case 3
                        passwordCodificado = passwordCodificado & Chr(Asc(item) + 6)
                    Case 4
                        passwordCodificado = passwordCodificado & Chr(Asc(item) + 3)
                    Case 5
                        passwordCodificado = passwordCodificado & Chr(Asc(item) + 7)
                    Case 6
                        passwordCodificado = passwordCodificado & Chr(Asc(item) + 10)
                    Case 7
                        passwordCodificado = passwordCodificado & Chr(Asc(item) + 11)
                    Case 8
                        passwordCodificado = passwordCodificado & Chr(Asc(item) + 9)
                    Case 9
                        passwordCodificado = passwordCodificado & Chr(Asc(item) + 14)
                End Select
                PosEncriptacion += 1
            Next
            m_PasswordSelladoTiempo = passwordCodificado
        End Set
    End Property
    ''' <summary>
    ''' Indica si la autoridad de sellado tiempo debe ser utilizada
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property usarServicioSelladoTiempo() As Boolean
        Get
            Return m_usarSelladoTiempo
        End Get
        Set(ByVal Value As Boolean)
            m_usarSelladoTiempo = Value
        End Set
    End Property

    ''' <summary>
    ''' Si es TRUE se pone como metadato el valor Hash SHA-256 del documento original concatenado con el Hash del certificado utilizado
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ponerMetadatoCSV() As Boolean
        Get
            Return m_ponerMetadatoCSV
        End Get
        Set(ByVal Value As Boolean)
            m_ponerMetadatoCSV = Value
        End Set
    End Property
#End Region

#Region "Métodos y Propiedades asociados con las propiedades del rectángulo de la firma visible"
    Public Property XInferiorIzquierdaRectanguloFirmaVisibleEnPulgadas() As Single
        Get
            Return Me._XInferiorIzquierdaRectanguloFirmaVisibleEnPulgadas
        End Get
        Set(ByVal value As Single)
            Me._XInferiorIzquierdaRectanguloFirmaVisibleEnPulgadas = value
        End Set
    End Property

    Public Property YInferiorIzquierdaRectanguloFirmaVisibleEnPulgadas() As Single
        Get
            Return Me._YInferiorIzquierdaRectanguloFirmaVisibleEnPulgadas
        End Get
        Set(ByVal value As Single)
            Me._YInferiorIzquierdaRectanguloFirmaVisibleEnPulgadas = value
        End Set
    End Property
    Public Property XSuperiorDerechaRectanguloFirmaVisibleEnPulgadas() As Single
        Get
            Return Me._XSuperiorDerechaRectanguloFirmaVisibleEnPulgadas
        End Get
        Set(ByVal value As Single)
            Me._XSuperiorDerechaRectanguloFirmaVisibleEnPulgadas = value
        End Set
    End Property
    Public Property YSuperiorDerechaRectanguloFirmaVisibleEnPulgadas() As Single
        Get
            Return Me._YSuperiorDerechaRectanguloFirmaVisibleEnPulgadas
        End Get
        Set(ByVal value As Single)
            Me._YSuperiorDerechaRectanguloFirmaVisibleEnPulgadas = value
        End Set
    End Property

    Public Property RotarRectanguloFirmaVisible() As Boolean
        Get
            Return Me.m_RotarRectanguloFirmaVisible
        End Get
        Set(ByVal value As Boolean)
            Me.m_RotarRectanguloFirmaVisible = value
        End Set
    End Property

    Public Property AnguloRotacionRectanguloFirmaVisible() As EnumAnguloRotacion
        Get
            Return Me._AnguloRotacionRectanguloFirmaVisible
        End Get
        Set(ByVal value As EnumAnguloRotacion)
            Me._AnguloRotacionRectanguloFirmaVisible = value
        End Set
    End Property
    Public Property NumeroPaginaFirmaVisible() As Integer
        Get
            Return Me._NumeroPaginaFirmaVisible
        End Get
        Set(ByVal value As Integer)
            Me._NumeroPaginaFirmaVisible = value
        End Set
    End Property

    Public Property OcultarIconoValidacionFirmaVisible() As Boolean
        Get
            Return Me.m_OcultarIconoValidacionFirmaVisible
        End Get
        Set(ByVal value As Boolean)
            Me.m_OcultarIconoValidacionFirmaVisible = value
        End Set
    End Property

    Public Property MostrarTextoPersonalizadoFirmaVisible() As Boolean
        Get
            Return Me.m_MostrarTextoPersonalizadoFirmaVisible
        End Get
        Set(ByVal value As Boolean)
            Me.m_MostrarTextoPersonalizadoFirmaVisible = value
        End Set
    End Property

    Public Property TextoPersonalizadoFirmaVisible() As String
        Get
            Return Me.m_TextoPersonalizadoFirmaVisible
        End Get
        Set(ByVal value As String)
            Me.m_TextoPersonalizadoFirmaVisible = value
        End Set
    End Property

    ''' <summary>
    ''' Indica si se deben poner los datos de firma en todas las páginas o solo en la primera
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IncluirInformacionFirmaTodasPaginas() As Boolean
        Get
            Return Me.m_IncluirInformacionFirmaTodasPaginas
        End Get
        Set(ByVal value As Boolean)
            Me.m_IncluirInformacionFirmaTodasPaginas = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' La librería itextSharp utiliza puntos
    ''' </summary>
    ''' <param name="pulgadas">Tamaño en pulgadas</param>
    ''' <returns>Tamaño en puntos</returns>
    ''' <remarks>1 pulgada = 72 puntos</remarks>
    Private Function PulgadasAPuntosDeItextSharp(ByVal pulgadas As Single) As Single
        ' iTextSharp measures in points, 72 per inch. The default rectangle corner of 2.083 x
        ' 0.694 inches becomes about 150 x 50 points.
        Return (pulgadas * 72.0F)
    End Function


    ''' <summary>
    ''' En PAdES se contempla la inclusión del Hash del documento y de información del certificado, esta función la calcula
    ''' </summary>
    ''' <param name="certificado"></param>
    ''' <param name="rutaFichero"></param>
    ''' <returns>SHA-256 del documento+SHA-1 del certificado</returns>
    ''' <remarks></remarks>
    Private Function obtenerHashDocumentoYCertificado(ByVal certificado As X509Certificate2, ByVal rutaFichero As String) As String
        'Obtenemos el valor Hash de la concatenación del valor SHA256 del Documento + SHA-1 del certificado
        Dim hashCertificado As String = certificado.GetCertHashString

        'Obtenemos el valor SHA-256 del documento y le concatenamos el Hash de la firma
        Dim shaArchivo As String = CalcularValoresHash.HashArchivo_Str(rutaFichero, CalcularValoresHash.Algorithm.SHA256)
        ' The value is SHA-256 over the text of the document hash followed by the certificate
        ' thumbprint, which is 40 hex characters for SHA-1. The order of concatenation and the
        ' text format of both hashes must stay the same, or the value no longer matches one
        ' computed elsewhere.
        Dim Hash_Documento_Certificado As String = CalcularValoresHash.HashString_Str(shaArchivo & hashCertificado, CalcularValoresHash.Algorithm.SHA256)
        Return Hash_Documento_Certificado
    End Function

    ''' <summary>
    ''' Obtiene el valor HASH de un certificado SHA-1
    ''' </summary>
    ''' <param name="rutaCertificado">Ruta asociada al certificado a utilizar</param>
    ''' <param name="Password">Password asociada</param>
    ''' <returns>VAlor sha-1 en string</returns>
    ''' <remarks></remarks>
    Private Function obtenerHashCertificado(ByVal rutaCertificado As String, ByVal Password As String) As String
        Dim ficheroPfx As Pkcs12Store = Nothing
        Dim [alias] As String = Nothing
        Dim esFichero As Boolean = True
        Dim cer4firma As X509Certificate2 = Nothing
        Dim hashCertificado As String = Nothing

        ' A value that is not an existing file path is treated as a certificate serial number and
        ' looked up in the default store, which is My of the current user.
        If (Not IO.File.Exists(rutaCertificado)) Then       'Si no existe el fichero la única opción es que se trate de un número de serie asociado con el almacén de windows
            esFichero = False
            Dim store As X509Store = Nothing
            Try
                store = New X509Store()
                store.Open(OpenFlags.ReadOnly)

                ' Passing False for validOnly lets expired or untrusted certificates match as
                ' well. The first match is taken when several share the serial number.
                Dim filterCollection As X509Certificate2Collection = store.Certificates.Find(X509FindType.FindBySerialNumber, rutaCertificado, False)

                If (filterCollection.Count > 0) Then
                    cer4firma = filterCollection(0)
                Else
                    m_UltimaExcepcion = Excepciones(9)  'No se ha localizado el certificado en el equipo
                    Return Nothing
                End If

            Catch ex As Exception
                m_UltimaExcepcion = ex.Message
                Return Nothing

            Finally
                store.Close()
            End Try
        End If

        Try
            ' A wrong password makes the store constructor throw, which ends in the Catch below.
            If (esFichero) Then
                Using bAlmacen As New System.IO.FileStream(rutaCertificado, IO.FileMode.Open, IO.FileAccess.Read)
                    ficheroPfx = New Pkcs12Store(bAlmacen, Password.ToCharArray())
                End Using

                ' Picks the first alias that carries a private key. The private key and chain used
                ' below are read from that alias.
                For Each [alias] In ficheroPfx.Aliases
                    If (ficheroPfx.IsKeyEntry([alias])) Then
                        Exit For
                    End If
                Next
                Dim privKey As Org.BouncyCastle.Crypto.AsymmetricKeyParameter = ficheroPfx.GetKey([alias]).Key
                Dim clientCertificadoEntry As X509CertificateEntry(), chain As Org.BouncyCastle.X509.X509Certificate()
                clientCertificadoEntry = ficheroPfx.GetCertificateChain([alias])
                ' tamanoChain is the index of the last certificate, not the count. The array below
                ' is declared with that upper bound, so it has Length elements.
                Dim tamanoChain As Integer = clientCertificadoEntry.Length - 1
                chain = New Org.BouncyCastle.X509.X509Certificate(tamanoChain) {}

                For i As Integer = 0 To clientCertificadoEntry.Length - 1
                    chain(i) = clientCertificadoEntry(i).Certificate
                Next

                Dim MiPfx_Dos As New Pkcs12Store()
                ' Only the signer's certificate, the first of the chain, is copied into the new
                ' store, under its subject DN as alias. Its thumbprint is the one returned.
                Dim can As String = chain(0).SubjectDN.ToString()
                Dim certCan As New X509CertificateEntry(chain(0))

                MiPfx_Dos.SetCertificateEntry(can, certCan)
                MiPfx_Dos.SetKeyEntry(can, New AsymmetricKeyEntry(privKey), New X509CertificateEntry() {certCan})

                'Material necesario para calcular la firma
                Dim random As New Org.BouncyCastle.Security.SecureRandom()
                Dim ms As New System.IO.MemoryStream()

                'Obtenemos el Hash del certificado
                MiPfx_Dos.Save(ms, Password.ToCharArray(), random)

                ' Only the thumbprint is needed, so the private key is not kept in the key store;
                ' Exportable allows it to be exported again.
                cer4firma = New X509Certificate2(ms.ToArray(), Password, X509KeyStorageFlags.Exportable)
            End If
        Catch ex As Exception
            m_UltimaExcepcion = ex.Message
            Return Nothing
        End Try
        ' Both branches end here. A certificate from the store and one rebuilt from the file give
        ' the same kind of thumbprint string.
        hashCertificado = cer4firma.GetCertHashString
        Return hashCertificado
    End Function

    ''' <summary>
    ''' En PAdES se contempla la inclusión del Hash del documento y de información del certificado, esta función la calcula
    ''' </summary>
    ''' <param name="rutaCertificado">Dirección del fichero del certificado</param>
    ''' <param name="Password">Password del certificado</param>
    ''' <param name="rutaFichero">Ruta del fichero</param>
    ''' <returns>SHA-256 del documento+SHA-1 del certificado</returns>
    ''' <remarks></remarks>
    Private Function obtenerHashDocumentoYCertificado(ByVal rutaCertificado As String, ByVal Password As String, ByVal rutaFichero As String) As String
        'Obtenemos el valor Hash de la concatenación del valor SHA256 del Documento + SHA-1 del certificado
        Dim hashCertificado As String = obtenerHashCertificado(rutaCertificado, Password)
        ' A certificate that could not be located or opened gives Nothing here. In that case
        ' m_UltimaExcepcion already holds the reason.
        If (hashCertificado Is Nothing) Then Return Nothing

        'Obtenemos el valor SHA-256 del documento y le concatenamos el Hash de la firma
        Dim shaArchivo As String = CalcularValoresHash.HashArchivo_Str(rutaFichero, CalcularValoresHash.Algorithm.SHA256)
        ' Same formula as the overload that takes an X509Certificate2. The only difference is that
        ' the thumbprint comes from a path or a serial number.
        Dim Hash_Documento_Certificado As String = CalcularValoresHash.HashString_Str(shaArchivo & hashCertificado, CalcularValoresHash.Algorithm.SHA256)
        Return Hash_Documento_Certificado
    End Function

    ''' <summary>
    ''' En PAdES se contempla la inclusión del Hash del documento y de información del certificado, esta función la calcula
    ''' </summary>
    ''' <param name="rutaCertificado">Dirección del fichero del certificado</param>
    ''' <param name="Password">Password del certificado</param>
    ''' <param name="documento">Documento comprimido en un array de Bytes</param>
    ''' <returns>SHA-256 del documento+SHA-1 del certificado</returns>
    ''' <remarks></remarks>
    Private Function obtenerHashDocumentoByteArrayYCertificado(ByVal rutaCertificado As String, ByVal Password As String, ByVal documento() As Byte) As String
        'Obtenemos el valor Hash de la concatenación del valor SHA256 del Documento + SHA-1 del certificado
        Dim hashCertificado As String = obtenerHashCertificado(rutaCertificado, Password)
        If (hashCertificado Is Nothing) Then Return Nothing

        'Obtenemos el valor SHA-256 del documento y le concatenamos el Hash de la firma
        Dim shaArchivo As String = CalcularValoresHash.HashByteArray_Str(documento, CalcularValoresHash.Algorithm.SHA256)
        ' Same formula as obtenerHashDocumentoYCertificado, but the document hash is taken from
        ' bytes in memory rather than from a file on disk.
        Dim Hash_Documento_Certificado As String = CalcularValoresHash.HashString_Str(shaArchivo & hashCertificado, CalcularValoresHash.Algorithm.SHA256)
        Return Hash_Documento_Certificado
    End Function

    Private Function obtenerPassword(ByVal cadenaCodificada As String) As String
        Dim passwordCodificado As String = String.Empty
        'Redistribución de caracteres
        Dim PosEncriptacion As Integer = 0     'hasta nueve
        ' These offsets must mirror the setter of PasswordSelladoTiempo exactly, position by
        ' position. If one table changes without the other, the getter no longer returns the
        ' password that was set.
        For Each item As Char In cadenaCodificada
            If PosEncriptacion = 10 Then
                'Empezamos a rotar
                PosEncriptacion = 0
            End If
            Select Case PosEncriptacion
                Case 0
                    passwordCodificado = passwordCodificado & Chr(Asc(item) - 15)
                Case 1
                    passwordCodificado = passwordCodificado & Chr(Asc(item) - 1)
                Case 2
                    passwordCodificado = passwordCodificado & Chr(Asc(item) - 17)
                Case 3
                    passwordCodificado = passwordCodificado & Chr(Asc(item) - 6)
                Case 4
                    passwordCodificado = passwordCodificado & Chr(Asc(item) - 3)
                Case 5
                    passwordCodificado = passwordCodificado & Chr(Asc(item) - 7)
                Case 6
                    passwordCodificado = passwordCodificado & Chr(Asc(item) - 10)
                Case 7
                    passwordCodificado = passwordCodificado & Chr(Asc(item) - 11)
                Case 8
                    passwordCodificado = passwordCodificado & Chr(Asc(item) - 9)
                Case 9
                    passwordCodificado = passwordCodificado & Chr(Asc(item) - 14)
            End Select
            PosEncriptacion += 1
        Next
        Return passwordCodificado
    End Function

    ''' <summary>
    ''' Inicializador
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
    End Sub


    ''' <summary>
    ''' Obtiene la última expresión de error donde la extensión del mismo recomienda ha sido generado en el interface
    ''' </summary>
    ''' <param name="indice"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function CasoError(ByVal indice As Integer) As String
        'Devuelve el texto asociado con el error
        If indice = 500 Then
            Return m_UltimaExcepcion
        Else
            Return Excepciones(indice)
        End If
    End Function

    ''' <summary>
    ''' Obtiene la última expresión de error donde la extensión del mismo recomienda ha sido generado en el interface
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function UltimoError() As String
        'Devuelve el texto asociado con el error
        Return m_UltimaExcepcion
    End Function
    ''' <summary>
    ''' Convierte el archivo pdf a tif
    ''' </summary>
    ''' <param name="rutaPdf">Ruta al fichero pdf</param>
    ''' <returns>true si se ha establecido correctamente</returns>
    ''' <remarks>obsoleto</remarks>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Private Function ConvertirPdfATif(ByVal rutaPdf As String) As Boolean
        'Verificamos licencia
        If (Not validado) Then
            m_UltimaExcepcion = Excepciones(10)     'No se ha validado la licencia
            Return False
        End If

        'Antes de cargar la imagen importamos el Pdf, para esto se apoya en el ejecutable PDFConversor.exe que fué programado con anterioridad para 
        'acometer este fin

        'Verificamos el directorio en donde se encuentra instalado el ejecutable para su ejecución
        If (IO.File.Exists(rutaPdf)) Then
            Try
                ' The converter's location is read from the default value of its App Paths key in
                ' HKLM. If that key is missing, the call fails and the Catch ends with the default
                ' False.
                Dim directorioEjecucion As String = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\PDFConversor.exe").GetValue("").ToString

                Dim miProceso As New System.Diagnostics.Process()

                miProceso.StartInfo.Arguments = rutaPdf
                miProceso.StartInfo.FileName = directorioEjecucion

                ' Only the start of the converter is reported. The process is not waited for, so
                ' the TIFF may not exist yet when this returns True.
                Return miProceso.Start()
            Catch ex As Exception

            End Try

        Else
            Return False       'No existe el fichero de entrada
        End If

    End Function

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function validoPassword(ByVal rutCertificado As String, ByVal password As String) As Boolean
        Try
            ' Opening the PKCS#12 store with the password is what tests it, because a wrong
            ' password raises an exception. A path that is not an existing file is not opened, and
            ' the function returns True.
            If (IO.File.Exists(rutCertificado)) Then
                Using fsCertificado As New System.IO.FileStream(rutCertificado, IO.FileMode.Open, IO.FileAccess.Read)
                    Dim ficheroPfx As New Pkcs12Store(fsCertificado, password.ToCharArray())
                End Using
            End If
        Catch e As Exception
            'Contraseña incorrecta
            Return False
        End Try

        Return True
    End Function

End Class
