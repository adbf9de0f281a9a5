Imports System.Runtime.InteropServices
Imports FreeImageAPI
Imports Validaciones
Imports Org.BouncyCastle.X509
Imports iTextSharp.text.pdf
Imports System.Collections.Generic
Imports Org.BouncyCastle.Asn1
Imports Org.BouncyCastle.Cms
Imports System.IO
Imports Org.BouncyCastle.Crypto
Public Class TSASign

    ''' <summary>
    ''' Opens the output file and builds an iTextSharp signing stamper over the reader. With append
    ''' True, the signature is added as an incremental update, so earlier revisions stay unchanged.
    ''' The returned appearance holds the stamper that the later PreClose and Close calls drive.
    ''' </summary>
    Private Shared Function CreateSignatureAppearance(ByVal reader As PdfReader, ByVal signedFileName As String, ByVal append As Boolean) As PdfSignatureAppearance
        Dim o As Stream = New FileStream(signedFileName, FileMode.Create)
        Dim stamper As PdfStamper = PdfStamper.CreateSignature(reader, o, ControlChars.NullChar, Nothing, append)
        Dim sap As PdfSignatureAppearance = stamper.SignatureAppearance
        Return sap
    End Function

    Public Shared Sub SignHashed(ByVal card As System.Security.Cryptography.X509Certificates.X509Certificate2, ByVal chain As Org.BouncyCastle.X509.X509Certificate(), ByVal sap As PdfSignatureAppearance, ByVal TsaServerUrl As String, ByVal TsaServerUser As String, ByVal TsaServerPassword As String)
        ' The adbe.pkcs7.sha1 subfilter matches what follows: a SHA-1 digest over the byte ranges,
        ' signed as the content of the CMS that SignMsg builds.
        Dim signature As New PdfSignature(PdfName.ADOBE_PPKMS, PdfName.ADBE_PKCS7_SHA1)
        signature.Date = New PdfDate(sap.SignDate)
        ' The signer name is the CN of the first chain certificate, which the other SignHashed
        ' overload fills from the card.
        signature.Name = PdfPKCS7.GetSubjectFields(chain(0)).GetField("CN")
        If sap.Reason IsNot Nothing Then
            signature.Reason = sap.Reason
        End If
        If sap.Location IsNot Nothing Then
            signature.Location = sap.Location
        End If
        sap.CryptoDictionary = signature
        ' Room for the CMS signature with its certificate and the time-stamp token with the
        ' TSA's certificates.
        Dim estimatedSize As Integer = 15000
        Dim exc As New Hashtable()
        ' Contents is written as a hex string, so each reserved byte takes two characters, plus
        ' two for the angle brackets: 15000 * 2 + 2 = 30002 characters reserved.
        exc(PdfName.CONTENTS) = estimatedSize * 2 + 2
        ' PreClose writes the document with that placeholder, so RangeStream yields every byte
        ' except the Contents gap. It must run before hashing, and Close must follow it.
        sap.PreClose(exc)

        Dim hash As Security.Cryptography.HashAlgorithm = New Security.Cryptography.SHA1CryptoServiceProvider()
        Dim rg As Stream = sap.RangeStream
        Dim leidos As Integer = 0
        Dim buf(8191) As Byte
        ' Reads the signed ranges in 8 KB blocks into the SHA-1 state. The zero-length
        ' TransformFinalBlock afterwards completes the digest so that hash.Hash can be read.
        leidos = rg.Read(buf, 0, 8192)
        While leidos > 0
            hash.TransformBlock(buf, 0, leidos, buf, 0)
            leidos = rg.Read(buf, 0, 8192)
        End While

        hash.TransformFinalBlock(buf, 0, 0)
        ' With detached False, the digest itself becomes the encapsulated content, and SignMsg
        ' adds a time-stamp token to the signer.
        Dim sh As Byte() = SignMsg(hash.Hash, card, False, TsaServerUrl, TsaServerUser, TsaServerPassword)

        ' The CMS is copied into a zero-filled buffer of exactly the reserved size so the hex
        ' string fills the placeholder; sh must not be longer than 15000 bytes.
        Dim paddedSig As Byte() = New Byte(estimatedSize - 1) {}

        Dim dic As New PdfDictionary()

        Array.Copy(sh, 0, paddedSig, 0, sh.Length)

        dic.Put(PdfName.CONTENTS, (New PdfString(paddedSig)).SetHexWriting(True))

        sap.Close(dic)
    End Sub
    ''' <summary>
    ''' Object identifier of the CMS time-stamp token unsigned attribute.
    ''' </summary>
    Const ID_TIME_STAMP_TOKEN As String = "1.2.840.113549.1.9.16.2.14"

    ''' <summary>
    ''' Signs msg through the .NET CMS API, embedding only the end-entity certificate. It then
    ''' reparses the encoding with BouncyCastle so each signer can receive an unsigned time-stamp
    ''' attribute, and returns the re-encoded CMS.
    ''' </summary>
    Public Shared Function SignMsg(ByVal msg As Byte(), ByVal signerCert As System.Security.Cryptography.X509Certificates.X509Certificate2, ByVal detached As Boolean, ByVal TsaServerUrl As String, ByVal TsaServerUser As String, ByVal TsaServerPassword As String) As Byte()
        Dim contentInfo As New System.Security.Cryptography.Pkcs.ContentInfo(msg)
        Dim signedCms As New System.Security.Cryptography.Pkcs.SignedCms(contentInfo, detached)
        Dim cmsSigner As New System.Security.Cryptography.Pkcs.CmsSigner(signerCert)
        cmsSigner.IncludeOption = System.Security.Cryptography.X509Certificates.X509IncludeOption.EndCertOnly
        signedCms.ComputeSignature(cmsSigner, False)

        Dim pkcs7 As Byte() = signedCms.Encode()

        Dim cms As New CmsSignedData(pkcs7)

        Dim signerStore As SignerInformationStore = cms.GetSignerInfos()
        Dim signers As ICollection = signerStore.GetSigners()
        Dim newSigners As New ArrayList()

        For Each signer As SignerInformation In signers
            Dim signature As Byte() = signer.GetSignature()

            ' The time-stamp request covers the SHA-1 of the signer's signature value, not msg, so
            ' the token dates that signature.
            Dim so1 As System.Security.Cryptography.SHA1 = New System.Security.Cryptography.SHA1CryptoServiceProvider
            Dim sh1 As Byte() = so1.ComputeHash(signature)
            Dim tsToken As Byte() = X509Utils.GetTimestampToken(TsaServerUrl, TsaServerUser, TsaServerPassword, sh1)

            Dim unsignedAttributes As New Hashtable()
            ' The token bytes are parsed as one ASN.1 object and wrapped in a SET as the attribute
            ' value. The new table replaces any unsigned attributes the signer had.
            Dim asn1 As Asn1Object = (New Asn1InputStream(tsToken)).ReadObject()
            Dim tsTokenAttr As New DerSet(asn1)
            Dim timestamp As New Org.BouncyCastle.Asn1.Cms.Attribute(New DerObjectIdentifier(ID_TIME_STAMP_TOKEN), tsTokenAttr)
            unsignedAttributes.Add(ID_TIME_STAMP_TOKEN, timestamp)

            Dim unsignedAtts As New AttributeTable(unsignedAttributes)

            newSigners.Add(SignerInformation.ReplaceUnsignedAttributes(signer, unsignedAtts))
        Next
        Dim signerStoreNew As New SignerInformationStore(newSigners)
        ' ReplaceSigners keeps the content and certificates of the first CMS and swaps in the
        ' time-stamped signer infos.
        Dim Cms2 As CmsSignedData = CmsSignedData.ReplaceSigners(cms, signerStoreNew)
        Return Cms2.GetEncoded()
    End Function

    ''' <summary>
    ''' Converts the card's certificate into a one-element BouncyCastle chain and opens an appending
    ''' appearance on signedFileName. It then sets reason and location and passes everything to the
    ''' hashing overload.
    ''' </summary>
    Public Shared Sub SignHashed(ByVal card As System.Security.Cryptography.X509Certificates.X509Certificate2, ByVal reader As PdfReader, ByVal signedFileName As String, ByVal reason As String, ByVal location As String, ByVal TsaServerUrl As String, ByVal TsaServerUser As String, ByVal TsaServerPassword As String)
        Dim parser As New X509CertificateParser()
        Dim chain As Org.BouncyCastle.X509.X509Certificate() = {parser.ReadCertificate(card.RawData)}
        Dim sap As PdfSignatureAppearance = CreateSignatureAppearance(reader, signedFileName, True)
        ' WINCER_SIGNED with no private key leaves the signature bytes to the caller, which is why
        ' the other overload builds Contents itself.
        sap.SetCrypto(Nothing, chain, Nothing, PdfSignatureAppearance.WINCER_SIGNED)
        sap.Reason = reason
        sap.Location = location
        SignHashed(card, chain, sap, TsaServerUrl, TsaServerUser, TsaServerPassword)
    End Sub
End Class

'PDFNet Constantes
<Guid("6A55AED6-EAFE-45B3-920A-B0150756FE93")>
Public Enum EnumAnguloRotacion
    ''' <summary>
    ''' Each member's value equals its angle in degrees.
    ''' </summary>
    Grados0 = 0
    Grados90 = 90
    Grados180 = 180
    Grados270 = 270
End Enum


'PDFNet Clases
Public Class PdfNetLicControlador
    ''' <summary>
    ''' Name of the function invoked on the license agent.
    ''' </summary>
    Const NombreMetodo As String = "CanIRun"
    Private Function CreateAgent() As Object
        ' Late-bound COM creation by ProgID; any failure here becomes an exception that Comprobar
        ' turns into False.
        Return CreateObject("Lorvivex.LicenseManagementSystem.ObmezaAgentWrapper20.Main.AgentWrapper20")
    End Function
    ''' <summary>
    ''' Returns True only when every numeric argument is non-negative, the program name is non-empty
    ''' and the agent's response is True. Arguments are sent as strings in the order name,
    ''' versionId, MayorVersion, ModeId.
    ''' </summary>
    Public Function Comprobar(ByVal versionId As Integer, ByVal MayorVersion As Integer, ByVal ModeId As Integer, ByVal ProgramName As String) As Boolean
        If versionId >= 0 AndAlso MayorVersion >= 0 AndAlso ModeId >= 0 AndAlso Not String.IsNullOrEmpty(ProgramName) Then
            Try
                Dim oe As Object
                Dim oAgentWrapper As Object = CreateAgent()
                Dim oParam As New List(Of String)
                oParam.Add(ProgramName)
                oParam.Add(versionId.ToString)
                oParam.Add(MayorVersion.ToString)
                oParam.Add(ModeId.ToString)
                ' InvokeFunction and Response resolve at run time, so a missing member throws and
                ' the catch returns False.
                oe = oAgentWrapper.InvokeFunction(NombreMetodo, oParam.ToArray())
                Return oe.Response
            Catch ex As Exception
                Return False
            End Try
        Else
            Return False
        End If
    End Function
End Class
