Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' xUnit builds one AlmacenPropio before this class's first test and passes that instance to every
''' test, so all tests share one store and both certificates; the folder is deleted once after the
''' last test.
''' </summary>
Public Class CertificarDocTests
    Implements IClassFixture(Of AlmacenPropio)

    Private Shared ReadOnly Datos As Byte() = Encoding.UTF8.GetBytes("contenido de prueba")
    Private ReadOnly almacen As AlmacenPropio
    Private ReadOnly cert, ajeno As X509Certificate2

    Public Sub New(ByVal almacen As AlmacenPropio)
        Me.almacen = almacen
        cert = almacen.Cert
        ajeno = almacen.Ajeno
    End Sub

    ''' <summary>
    ''' Signs Datos with the store's certificate, found by its serial number, and fails the test
    ''' unless the call returns 0.
    ''' </summary>
    Private Function Firmado() As Byte()
        Dim salida As Byte() = Nothing
        Assert.Equal(0, CertificarDoc.FirmarDatos(cert.SerialNumber, Datos, salida))
        Return salida
    End Function

    ''' <summary>Presses the selection dialog's Aceptar or Cancelar from inside its modal loop.</summary>
    Private Shared Sub Responder(ByVal aceptar As Boolean)
        ' A Windows Forms timer ticks on the UI thread, and the modal dialog's message loop keeps
        ' dispatching it, so the tick runs while SeleccionarCertificado is blocked. Stopping first
        ' makes it act once. OpenForms(0) is taken to be the dialog because no other form is open.
        Dim reloj As New Timer With {.Interval = 100}
        AddHandler reloj.Tick, Sub()
                                   reloj.Stop()
                                   Dim dialogo As Form = Application.OpenForms(0)
                                   If aceptar Then dialogo.AcceptButton.PerformClick() Else dialogo.CancelButton.PerformClick()
                               End Sub
        reloj.Start()
    End Sub

    <Fact>
    Public Sub SeleccionarCertificado_Da1ConElAlmacenVacioYLaSerieElegida()
        Dim elegido As String = Nothing
        ' Before EnlazarMY, the store that New X509Store() opens is still empty, so the call gives
        ' 1.
        Assert.Equal(1, CertificarDoc.SeleccionarCertificado(elegido))
        Assert.Equal("El almacén de certificados está vacío", CertificarDoc.CasoError(1))

        almacen.EnlazarMY()
        Responder(True)
        Assert.Equal(0, CertificarDoc.SeleccionarCertificado(elegido))
        Assert.Equal(cert.SerialNumber, elegido)
        ' Cancelar gives an empty collection, which has no (0).
        Responder(False)
        ' The failed selection leaves elegido holding the serial chosen before.
        Assert.Equal(500, CertificarDoc.SeleccionarCertificado(elegido))
        Assert.Equal(cert.SerialNumber, elegido)
    End Sub

    <Fact>
    Public Sub EncriptarDatos_DesEncriptarDatosDevuelveLosDatos()
        Dim cifrado As Byte() = Nothing, claro As Byte() = Nothing
        Assert.Equal(0, CertificarDoc.EncriptarDatos(cert.SerialNumber, Datos, cifrado))
        Assert.Equal(0, CertificarDoc.DesEncriptarDatos(cifrado, claro))
        Assert.Equal(Datos, claro)
    End Sub

    <Fact>
    Public Sub DesEncriptarDatos_ParaUnCertificadoFueraDelAlmacenDa500()
        ' The data is encrypted for the certificate outside the store, so no key there can open
        ' it: the result is 500, and claro stays Nothing.
        Dim sobre As New EnvelopedCms(New ContentInfo(Datos))
        sobre.Encrypt(New CmsRecipient(ajeno))
        Dim claro As Byte() = Nothing
        Assert.Equal(500, CertificarDoc.DesEncriptarDatos(sobre.Encode(), claro))
        Assert.Null(claro)
    End Sub

    <Fact>
    Public Sub FirmarDatos_FirmaConElCertificadoYLlevaLosDatos()
        Dim firma As New SignedCms()
        firma.Decode(Firmado())
        Assert.Equal(cert.Thumbprint, firma.SignerInfos(0).Certificate.Thumbprint)
        Assert.Equal(Datos, firma.ContentInfo.Content)
    End Sub

    <Fact>
    Public Sub VerificarFirma_DaCorrectaUnaFirmaValida()
        Dim correcta As Boolean = False
        Assert.Equal(0, CertificarDoc.VerificarFirma(Firmado(), correcta))
        Assert.True(correcta)
    End Sub

    <Fact>
    Public Sub ExtraerDatosFirmados_DevuelveLosDatos()
        Dim salida As Byte() = Nothing
        Assert.Equal(0, CertificarDoc.ExtraerDatosFirmados(Firmado(), salida))
        Assert.Equal(Datos, salida)
    End Sub

    <Fact>
    Public Sub SerieDesconocida_Da2()
        Dim salida As Byte() = Nothing
        ' The serial matches no certificate in the store, so signing and encrypting both return 2
        ' and leave salida Nothing.
        Assert.Equal(2, CertificarDoc.FirmarDatos("0BADC0DE", Datos, salida))
        Assert.Equal(2, CertificarDoc.EncriptarDatos("0BADC0DE", Datos, salida))
        Assert.Equal("No se ha encontrado el certificado especificado", CertificarDoc.CasoError(2))
        Assert.Null(salida)
    End Sub

    <Fact>
    Public Sub FirmaAlteradaONoConfiable_NoEsCorrectaYNoSeExtrae()
        ' The last byte belongs to the signature value.
        Dim alterada As Byte() = Firmado()
        ' Flipping the lowest bit of the last byte, for example 0x5A to 0x5B, breaks the signature
        ' while the data stays readable.
        alterada(alterada.Length - 1) = alterada(alterada.Length - 1) Xor CByte(1)
        ' A sound signature by a certificate whose chain reaches no trusted root.
        Dim ajena As New SignedCms(New ContentInfo(Datos))
        ajena.ComputeSignature(New CmsSigner(ajeno))
        For Each firmado As Byte() In {alterada, ajena.Encode()}
            Dim correcta As Boolean = True, salida As Byte() = Nothing
            ' The check itself runs, so the code is 0 and the verdict comes back in correcta.
            ' ExtraerDatosFirmados refuses the same data with 3.
            Assert.Equal(0, CertificarDoc.VerificarFirma(firmado, correcta))
            Assert.False(correcta)
            Assert.Equal(3, CertificarDoc.ExtraerDatosFirmados(firmado, salida))
            Assert.Equal("No se ha podido comprobar la firma", CertificarDoc.CasoError(3))
            Assert.Null(salida)
        Next
    End Sub

    <Fact>
    Public Sub CasoError_500DaElMensajeGuardadoYFueraDeRangoLanza()
        Dim salida As Byte() = Nothing
        ' The expected text comes from the same failing Decode, so the test does not depend on the
        ' framework's wording; code 500 returns the last stored exception message.
        Dim esperado As String = Assert.ThrowsAny(Of Exception)(Sub() Call New SignedCms().Decode(Nothing)).Message
        Assert.Equal(500, CertificarDoc.ExtraerDatosFirmados(Nothing, salida))
        Assert.Equal(esperado, CertificarDoc.CasoError(500))
        ' Other codes index a fixed message table, which has no entry 4, so the lookup throws.
        Assert.Throws(Of IndexOutOfRangeException)(Function() CertificarDoc.CasoError(4))
    End Sub
End Class
