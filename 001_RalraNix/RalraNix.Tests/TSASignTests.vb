Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports iTextSharp.text.pdf
Imports Org.BouncyCastle.Asn1
Imports Org.BouncyCastle.Cms
Imports Org.BouncyCastle.Tsp
Imports Org.BouncyCastle.X509
Imports RalraNix
Imports Xunit

''' <summary>
''' Checks TSASign against the time-stamp server that ServidorTsa starts once for the whole class
''' through the xUnit class fixture. SignMsg must carry a time-stamp token over the signer's
''' signature, SignHashed must leave a PDF with one signature, and an unreachable or wrong URL must
''' surface as a WebException.
''' </summary>
Public Class TSASignTests
    Implements IClassFixture(Of ServidorTsa)

    Private ReadOnly tsa As ServidorTsa
    Private ReadOnly datos As Byte() = Text.Encoding.UTF8.GetBytes("mensaje sellado")

    Public Sub New(ByVal tsa As ServidorTsa)
        Me.tsa = tsa
    End Sub

    <Fact>
    Public Sub SignMsg_ElFirmanteLlevaUnSelloSobreSuFirma()
        ' False keeps the message inside the CMS, so SignedContent gives it back.
        Dim cms As New CmsSignedData(TSASign.SignMsg(datos, Certificado(), False, tsa.Url, "", ""))
        Assert.Equal(datos, CType(cms.SignedContent.GetContent(), Byte()))
        For Each firmante As SignerInformation In cms.GetSignerInfos().GetSigners()
            Assert.True(firmante.Verify(New X509CertificateParser().ReadCertificate(Certificado().RawData)))
            ' This OID is the unsigned attribute that holds the time-stamp token; its value is
            ' parsed as a CMS structure.
            Dim sello As Org.BouncyCastle.Asn1.Cms.Attribute = firmante.UnsignedAttributes(New DerObjectIdentifier("1.2.840.113549.1.9.16.2.14"))
            Dim token As New TimeStampToken(New CmsSignedData(sello.AttrValues(0).GetEncoded()))
            ' The token's imprint is the SHA-1 of the signature value, so the stamp covers the
            ' signature itself.
            Assert.Equal(SHA1.Create().ComputeHash(firmante.GetSignature()), token.TimeStampInfo.GetMessageImprintDigest())
        Next
    End Sub

    <Fact>
    Public Sub SignHashed_DejaElPdfFirmado()
        Dim firmado As String = Path.Combine(Carpeta, "sellado.pdf")
        TSASign.SignHashed(Certificado(), New PdfReader(CrearPdf("para-sellar.pdf")), firmado, "Prueba", "Madrid", tsa.Url, "", "")
        Dim lector As New PdfReader(firmado)
        Assert.Equal(1, lector.AcroFields.GetSignatureNames().Count)
        lector.Close()
    End Sub

    <Fact>
    Public Sub SinServidorOConUrlErronea_LaFirmaFalla()
        ' Binding to port 0 and stopping at once yields a port where nothing listens.
        Dim libre As New Sockets.TcpListener(IPAddress.Loopback, 0)
        libre.Start()
        Dim nadie As String = "http://127.0.0.1:" & CType(libre.LocalEndpoint, IPEndPoint).Port & "/"
        libre.Stop()
        Assert.Throws(Of WebException)(Function() TSASign.SignMsg(datos, Certificado(), False, nadie, "", ""))
        ' The server is up, but an unknown path fails with a WebException too.
        Assert.Throws(Of WebException)(Function() TSASign.SignMsg(datos, Certificado(), False, tsa.Url & "otra", "", ""))
    End Sub
End Class
