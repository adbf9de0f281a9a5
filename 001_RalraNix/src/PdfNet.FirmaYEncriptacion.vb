' Signs a PDF with a certificate that comes either from a PKCS#12 file or, when rutaCertificado is
' not an existing file, from the current user's personal certificate store matched by serial
' number. firmarYEncriptarPDF also encrypts non-PDF/A output with AES-128; firmarPDF only signs.
' Both methods follow the same path: check validado, optionally compute a CSV value into
' oMetaDatos, open a PdfReader, and stamp into a sibling "firmado" file. They then sign in one of
' three ways: iText with a BouncyCastle key, an external SHA-1 digest passed to SignMsg, or
' TSASign for time stamping. Results are integer codes, and the matching Excepciones text is left
' in m_UltimaExcepcion. ObtenerCertificados lists the store's certificates.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data
Imports System.Security.Cryptography
Imports System.Security.Cryptography.pkcs
Imports System.Text
Imports System.Runtime.InteropServices

Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.xml
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports System.Net

Imports RalraNix.General
Imports Org.BouncyCastle.X509
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Asn1
Imports Org.BouncyCastle.Asn1.Pkcs
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Utilities


Partial Public Class PdfNet

#Region "firma y encriptacion"
    ''' <summary>
    ''' Returns 0 on success, 10 when validado is False, 9 when no store certificate has the given
    ''' serial, 500 when the store lookup throws, 11 after a WebException and 5 for other failures.
    ''' rutaCertificado is a .pfx/.p12 path or, if no such file exists, a serial number. The owner
    ''' password both opens the input, so an already encrypted PDF can be read, and becomes the
    ''' owner password of the output.
    ''' </summary>
    <ComVisible(True)>
    Public Function firmarYEncriptarPDF(rutaPDF As String, rutaCertificado As String, Password As String, FirmaVisible As Boolean, passwordEncriptacionPropietario As String, passwordEncriptacionUsuario As String, Optional ByVal PDFstream As Stream = Nothing) As Integer
        ' Checked before any file is touched, so an unvalidated instance leaves the PDF and the
        ' temporary file alone.
        If validado = False Then
            m_UltimaExcepcion = Excepciones(10)
            Return 10
        End If

        Dim bFalloTSA As Boolean = False
        Dim CSV As String = String.Empty
        ' The CSV is only computed when something will use it: the metadata entry, or custom
        ' visible-signature text containing the $CSV$ placeholder.
        If ponerMetadatoCSV OrElse (MostrarTextoPersonalizadoFirmaVisible AndAlso TextoPersonalizadoFirmaVisible.Contains("$CSV$")) Then
            CSV = obtenerHashDocumentoYCertificado(rutaCertificado, Password, rutaPDF)
        End If
        ' The old entry is removed before adding, so the metadata holds a single CSV entry. An
        ' empty CSV leaves any existing entry as it was.
        If ponerMetadatoCSV Then
            If Not String.IsNullOrEmpty(CSV) Then
                oMetaDatos.EliminarMetaDato(C_TituloMetadatoCSV)
                oMetaDatos.AnnadirMetaDato(C_TituloMetadatoCSV, CSV)
            End If
        End If

        ' True means a PKCS#12 file whose private key iText uses directly. False means a store
        ' certificate, whose signature is produced through SignMsg or TSASign with the
        ' X509Certificate2.
        Dim bUsuario As Boolean = True


            Dim cert As X509Certificate2
            If Not File.Exists(rutaCertificado) Then
                bUsuario = False
                Dim store As X509Store
                Try
                store = New X509Store()
                store.Open(OpenFlags.ReadOnly)
                    ' validOnly is False, so expired or untrusted certificates still match; only
                    ' the first match is used.
                    Dim FoundCertificates As X509Certificate2Collection = store.Certificates.Find(X509FindType.FindBySerialNumber, rutaCertificado, False)
                    If FoundCertificates.Count > 0 Then
                        cert = FoundCertificates(0)
                    Else
                        m_UltimaExcepcion = Excepciones(9)
                        Return 9
                    End If
                Catch ex As Exception
                    m_UltimaExcepcion = ex.Message
                    ' 500 is outside the Excepciones codes, and the raw exception message is kept
                    ' instead of a table entry.
                    Return 500
                Finally

                    ' The Finally runs on the Return 9 and Return 500 paths too, so the store is
                    ' closed before leaving.
                    store.Close()
                End Try

            End If

            Dim iExcepcion As Integer = 0
            ' The output goes to a temporary name built by appending "firmado", e.g. C:\doc.pdf
            ' becomes C:\doc.pdffirmado. FileMode.Create truncates any leftover from an earlier
            ' run.
            Dim rutaNuevoPDF As String = rutaPDF + "firmado"
            Dim fsNuevoPDF As New FileStream(rutaNuevoPDF, FileMode.Create, FileAccess.Write)
            Dim reader As PdfReader = Nothing
            If Not IsNothing(PDFstream) Then
                ' When a stream is given, it is read instead of the file, but rutaPDF still names
                ' the temporary file and is overwritten at the end.
                reader = New PdfReader(PDFstream, System.Text.Encoding.ASCII.GetBytes(passwordEncriptacionPropietario))
            Else

                reader = New PdfReader(rutaPDF, System.Text.Encoding.ASCII.GetBytes(passwordEncriptacionPropietario))
            End If

            Dim stamper As PdfStamper = Nothing
            Dim bFallo As Boolean = False

            Try
                ' PDF/A input is stamped in append mode and left unencrypted, since PDF/A does not
                ' allow encryption. Other input is rewritten and encrypted.
                Dim esPDFADocument As Boolean = IsPDFADocument(reader)
                If esPDFADocument Then
                    ' A null character as PDF version tells iText to keep the reader's version.
                    stamper = PdfStamper.CreateSignature(reader, fsNuevoPDF, vbNullChar, Nothing, True)
                Else
                    stamper = PdfStamper.CreateSignature(reader, fsNuevoPDF, vbNullChar, Nothing, False)
                    ' The user password, then the owner password; readers are granted printing
                    ' only, with AES-128 encryption.
                    stamper.SetEncryption(System.Text.Encoding.ASCII.GetBytes(passwordEncriptacionUsuario), System.Text.Encoding.ASCII.GetBytes(passwordEncriptacionPropietario), PdfWriter.ALLOW_PRINTING, PdfWriter.ENCRYPTION_AES_128)
                End If

                ' Info and XMP from oMetaDatos replace the document's own only for non-PDF/A
                ' files, and only once oMetaDatos has been initialised.
                If Not esPDFADocument Then
                    If oMetaDatos.bYaInicializado Then
                        stamper.MoreInfo = oMetaDatos.ObtenerInfo()
                        stamper.XmpMetadata = oMetaDatos.ObtenerStream
                    End If
                End If

                Dim keyStore As Pkcs12Store

                ' A wrong password or unreadable file throws here and reaches the outer catch as
                ' code 5.
                If bUsuario Then
                    Using fsCertificado As New FileStream(rutaCertificado, IO.FileMode.Open, IO.FileAccess.Read)
                        keyStore = New Pkcs12Store(fsCertificado, Password.ToCharArray())
                    End Using
                Else

                End If

                Dim appearance As PdfSignatureAppearance = stamper.SignatureAppearance
                If bUsuario Then
                    Dim alias2 As String
                    ' Picks the first alias that holds a private key; certificate-only entries
                    ' such as CA certificates are skipped.
                    Dim tmp As IEnumerator = keyStore.Aliases.GetEnumerator
                    While tmp.MoveNext
                        alias2 = CStr(tmp.Current)
                        If keyStore.IsKeyEntry(alias2) Then
                            Exit While
                        End If
                    End While

                    Dim pk As Org.BouncyCastle.Crypto.AsymmetricKeyParameter = keyStore.GetKey(alias2).Key
                    Dim lCertificadoSinParse As X509CertificateEntry() = keyStore.GetCertificateChain(alias2)

                    ' Converts the chain entries to BouncyCastle certificates; index 0 is the
                    ' signer certificate whose CN is drawn later.
                    Dim certChain As Org.BouncyCastle.X509.X509Certificate() = New Org.BouncyCastle.X509.X509Certificate(lCertificadoSinParse.Length - 1) {}
                    For k As Integer = 0 To lCertificadoSinParse.Length - 1
                        certChain(k) = lCertificadoSinParse(k).Certificate
                    Next

                    ' Because the private key is supplied, iText computes the signature itself
                    ' when the stamper is closed in the Finally block.
                    appearance.SetCrypto(pk, certChain, Nothing, PdfSignatureAppearance.WINCER_SIGNED)

                    appearance.Reason = m_RazondeFirma
                    appearance.Location = m_Localizacion

                    If FirmaVisible Then
                        ' For PDF/A, a CSV already stored in the document's own Info wins over the
                        ' computed one, so the visible text shows the value the file carries.
                        If esPDFADocument Then
                            prepararFirmaVisiblePDFA(reader, appearance)
                            Dim oMetadatosDocumento As New CMetaDatos(reader.Info)
                            Dim ValorMetaCSV As String = oMetadatosDocumento.ObtenerMetadato(C_TituloMetadatoCSV)
                            If ValorMetaCSV <> "" Then '(Si el valor del csv viene metido en los medatos del documento se pone el de los metadatos)
                                CSV = ValorMetaCSV
                            End If
                        End If
                        ' The signer's common name from the subject DN is the name drawn inside
                        ' the visible rectangle.
                        Dim NombreFirmante As String = iTextSharp.text.pdf.PdfPKCS7.GetSubjectFields(certChain(0)).GetField("CN")
                        realizarRectanguloFirmaVisible(appearance, NombreFirmante, CSV)
                    End If

                    ' In the time-stamp path, TSASign.SignHashed completes the signature, which is
                    ' why the Finally block does not close the stamper when
                    ' usarServicioSelladoTiempo is set.
                    If usarServicioSelladoTiempo Then

                        ' The BouncyCastle key is repackaged into an in-memory PKCS#12, protected
                        ' with the same password, because SignHashed is given an X509Certificate2.
                        Dim store2 As New Pkcs12Store()
                        ' The subject DN serves as alias for both the certificate and the key
                        ' entry, tying the key to its certificate in the exported container.
                        Dim friendlyName As String = certChain(0).SubjectDN.ToString
                        Dim certEntry As New X509CertificateEntry(certChain(0))
                        store2.SetCertificateEntry(friendlyName, certEntry)
                        store2.SetKeyEntry(friendlyName, New AsymmetricKeyEntry(pk), New X509CertificateEntry() {certEntry})
                        Dim sr As New Org.BouncyCastle.Security.SecureRandom
                        Dim ms As New MemoryStream()
                        store2.Save(ms, Password.ToCharArray(), sr)

                        ' Exportable lets the signing code read the key back from the reloaded
                        ' certificate.
                        Dim certDuplicado As New X509Certificate2(ms.ToArray(), Password, X509KeyStorageFlags.Exportable)

                        TSASign.SignHashed(certDuplicado, certChain, appearance, WebSelladoTiempo, UsuarioSelladoTiempo, PasswordSelladoTiempo)
                    End If

                Else

                    ' Declared outside the Try so the later Close step can pass the same Contents
                    ' dictionary.
                    Dim dic2 As New PdfDictionary()
                    Try

                        If Not bFallo Then
                            'Elimina la parte de la informacion del certificado
                            Dim cp As New X509CertificateParser()
                            ' Only the signer certificate is embedded, re-parsed from the store
                            ' certificate's DER bytes. The key is Nothing, so iText reserves the
                            ' signature but does not compute it.
                            Dim chain As Org.BouncyCastle.X509.X509Certificate() = New Org.BouncyCastle.X509.X509Certificate() {cp.ReadCertificate(cert.RawData)}
                            appearance.SetCrypto(Nothing, chain, Nothing, PdfSignatureAppearance.WINCER_SIGNED)
                            appearance.Reason = m_RazondeFirma
                            appearance.Location = m_Localizacion

                            If FirmaVisible Then
                                If esPDFADocument Then
                                    prepararFirmaVisiblePDFA(reader, appearance)
                                    Dim oMetadatosDocumento As New CMetaDatos(reader.Info)
                                    Dim ValorMetaCSV As String = oMetadatosDocumento.ObtenerMetadato(C_TituloMetadatoCSV)
                                    If ValorMetaCSV <> "" Then '(Si el valor del csv viene metido en los medatos del documento se pone el de los metadatos)
                                        CSV = ValorMetaCSV
                                    End If
                                End If
                                Dim NombreFirmante As String = iTextSharp.text.pdf.PdfPKCS7.GetSubjectFields(chain(0)).GetField("CN")

                                realizarRectanguloFirmaVisible(appearance, NombreFirmante, CSV)
                            End If

                            If usarServicioSelladoTiempo = False Then

                                ' The adbe.pkcs7.sha1 subfilter means Contents must hold a PKCS#7
                                ' over the SHA-1 digest computed below.
                                Dim dic As PdfSignature = New PdfSignature(PdfName.ADOBE_PPKMS, PdfName.ADBE_PKCS7_SHA1)
                                dic.Date = New PdfDate(appearance.SignDate)
                                dic.Name = iTextSharp.text.pdf.PdfPKCS7.GetSubjectFields(chain(0)).GetField("CN")
                                ' In VB a string compared with Nothing equals the empty string, so
                                ' both tests reject null and empty alike; empty values are left
                                ' out of the dictionary.
                                If appearance.Reason <> Nothing AndAlso appearance.Reason <> "" Then
                                    dic.Reason = appearance.Reason
                                End If
                                If appearance.Location <> Nothing AndAlso appearance.Location <> "" Then
                                    dic.Location = appearance.Location
                                End If
                                appearance.CryptoDictionary = dic

                                'Comienza la firma
                                Dim estimatedSize As Integer = 4000
                                Dim exc As New Hashtable()
                                ' Reserves room for Contents: 4000 signature bytes written as hex
                                ' take 8000 characters, plus 2 for the angle brackets, giving
                                ' 8002.
                                exc(PdfName.CONTENTS) = estimatedSize * 2 + 2
                                ' Writes the document with a placeholder for Contents and exposes
                                ' the byte ranges that the signature covers.
                                appearance.PreClose(exc)

                                Dim hash As System.Security.Cryptography.HashAlgorithm = New System.Security.Cryptography.SHA1CryptoServiceProvider()

                                ' RangeStream is the whole file minus the Contents gap; it is
                                ' hashed in 8192-byte chunks until Read returns 0.
                                Dim rg As Stream = appearance.RangeStream
                                Dim length As Integer = 0
                                Dim buf As Byte() = New Byte(8191) {}
                                length = rg.Read(buf, 0, 8192)

                                While length > 0
                                    hash.TransformBlock(buf, 0, length, buf, 0)
                                    length = rg.Read(buf, 0, 8192)
                                End While


                                ' A zero-length final block completes the digest so that hash.Hash
                                ' becomes available.
                                hash.TransformFinalBlock(buf, 0, 0)

                                'Realiza la firma propiamente dicha
                                Dim pk2 As Byte() = SignMsg(hash.Hash, cert, False)

                                ' Zero-padding to exactly 4000 bytes fills the reserved
                                ' 8002-character slot. A signature longer than 4000 bytes makes
                                ' Array.Copy throw, which is caught below as code 5.
                                Dim outp(estimatedSize - 1) As Byte
                                System.Array.Copy(pk2, 0, outp, 0, pk2.Length)

                                dic2.Put(PdfName.CONTENTS, New PdfString(outp).SetHexWriting(True))
                                ' Writes Contents into the reserved gap and finishes the temporary
                                ' file.
                                appearance.Close(dic2)
                            Else

                                ' For a store certificate with time stamping, TSASign receives the
                                ' X509Certificate2 directly and performs the signing and closing.
                                TSASign.SignHashed(cert, chain, appearance, WebSelladoTiempo, UsuarioSelladoTiempo, PasswordSelladoTiempo)

                            End If

                        End If

                    Catch ew As WebException
                        ' A WebException is taken as a failed call to the time-stamp service and
                        ' later becomes code 11; no message is stored here.
                        bFalloTSA = True
                        bFallo = True
                    Catch ex As Exception
                        m_UltimaExcepcion = ex.Message
                        bFallo = True
                    End Try

                    Try
                        If bUsuario AndAlso Not usarServicioSelladoTiempo Then
                            appearance.Close(dic2)
                        End If
                    Catch ex As Exception
                        m_UltimaExcepcion = "No se pudo ejecutar sap.Close(dic2). " + ex.Message
                        bFallo = True
                    End Try
                End If

                ' For a store certificate, the temporary file is already complete, so it
                ' overwrites the original here. For a file certificate, the copy waits until the
                ' stamper is closed in the Finally block.
                If bFallo = False Then
                    Try
                        If bUsuario = False Then
                            File.Copy(rutaNuevoPDF, rutaPDF, True)
                        End If
                    Catch
                        ' The original stays unsigned, so the call fails.
                        iExcepcion = 5
                    End Try
                Else
                    ' A time-stamp failure reports 11; any other inner failure reports 5.
                    If bFalloTSA Then
                        m_UltimaExcepcion = Excepciones(11)
                        iExcepcion = 11
                    Else
                        m_UltimaExcepcion = Excepciones(5)
                        iExcepcion = 5
                    End If

                End If

            Catch ew As WebException
                ' Exceptions outside the inner Try, such as a bad keystore password or an
                ' encryption error, end here.
                bFallo = True
                m_UltimaExcepcion = Excepciones(11)
                iExcepcion = 11
            Catch ex As Exception
                bFallo = True
                m_UltimaExcepcion = Excepciones(5)
                iExcepcion = 5
            Finally
                ' Only the file-certificate path without time stamping still has the stamper open;
                ' closing it is what writes the iText-computed signature.
                If bUsuario Then
                    If usarServicioSelladoTiempo = False Then
                        If Not IsNothing(stamper) Then
                            stamper.Close()
                        End If
                    End If

                End If

                ' Overwrites rutaPDF with the signed temporary file; on the store path this
                ' repeats the copy done above.
                If bFallo = False Then
                    File.Copy(rutaNuevoPDF, rutaPDF, True)
                End If
                Try

                    ' If deleting fails because the output stream is still open, the stream is
                    ' closed and deletion retried. A second failure is ignored and leaves the
                    ' temporary file behind.
                    File.Delete(rutaNuevoPDF)
                Catch
                    Try
                        fsNuevoPDF.Close()
                        File.Delete(rutaNuevoPDF)
                    Catch ex As Exception
                    End Try
                End Try

            End Try

            ' The message is refreshed from the final code, so success leaves Excepciones(0) and
            ' replaces any text set by inner catches.
            m_UltimaExcepcion = Excepciones(iExcepcion)
            Return iExcepcion

    End Function
#End Region

#Region "Firma Solo"
    ''' <summary>
    ''' Signs without encrypting. With a non-null PDFstream, the input is read from the stream and
    ''' the output is written straight to rutaPDF with no temporary file, copy or deletion, and
    ''' PDF/A detection is skipped. Return codes match firmarYEncriptarPDF.
    ''' </summary>
    <ComVisible(True)>
    Public Function firmarPDF(rutaPDF As String, rutaCertificado As String, Password As String, FirmaVisible As Boolean, PDFstream As IO.Stream) As Integer
        If validado = False Then
            m_UltimaExcepcion = Excepciones(10)
            Return 10
        End If

        Dim bFalloTSA As Boolean = False
        Dim CSV As String = String.Empty
        If ponerMetadatoCSV OrElse (MostrarTextoPersonalizadoFirmaVisible AndAlso TextoPersonalizadoFirmaVisible.Contains("$CSV$")) Then
            CSV = obtenerHashDocumentoYCertificado(rutaCertificado, Password, rutaPDF)
        End If
        If ponerMetadatoCSV Then
            If Not String.IsNullOrEmpty(CSV) Then '(Solo se añade el metadato CSV si existe)
                oMetaDatos.EliminarMetaDato(C_TituloMetadatoCSV)
                oMetaDatos.AnnadirMetaDato(C_TituloMetadatoCSV, CSV)
            End If
        End If

        Dim bUsuario As Boolean = True


            Dim cert As X509Certificate2
            If Not File.Exists(rutaCertificado) Then
                bUsuario = False
                Dim store As X509Store
                Try
                    store = New X509Store()
                    store.Open(OpenFlags.ReadOnly)
                    ' The serial is looked up upper-cased, then every certificate is also compared
                    ' case-insensitively with StrComp. A certificate may be added twice, which
                    ' does not matter since only the first match is used.
                    Dim FoundCertificates As X509Certificate2Collection = store.Certificates.Find(X509FindType.FindBySerialNumber, rutaCertificado.ToUpper, False)
                    Dim enume As X509Certificate2Enumerator = store.Certificates.GetEnumerator
                    While enume.MoveNext
                        Dim certificado As X509Certificates.X509Certificate = enume.Current
                        Dim ss = certificado.GetSerialNumberString
                        If StrComp(ss, rutaCertificado, CompareMethod.Text) = 0 Then
                            FoundCertificates.Add(certificado)
                        End If
                    End While
                    If FoundCertificates.Count > 0 Then
                        cert = FoundCertificates(0)
                    Else
                        m_UltimaExcepcion = Excepciones(9)
                        Return 9
                    End If
                Catch ex As Exception
                    m_UltimaExcepcion = ex.Message
                    Return 500
                Finally

                    store.Close()
                End Try

            End If

            Dim iExcepcion As Integer = 0
            Dim rutaNuevoPDF As String
            ' e.g. with a stream, "a.pdf" is written directly; without one, the output goes to
            ' "a.pdffirmado" and is copied back afterwards.
            If Not IsNothing(PDFstream) Then
                rutaNuevoPDF = rutaPDF
            Else
                rutaNuevoPDF = rutaPDF + "firmado"
            End If
            Dim fsNuevoPDF As New FileStream(rutaNuevoPDF, FileMode.Create, FileAccess.Write)

            Dim reader As PdfReader = Nothing
            If Not IsNothing(PDFstream) Then
                ' No password is passed, so unlike firmarYEncriptarPDF this reader is opened
                ' without an owner password.
                reader = New PdfReader(PDFstream)
            Else
                reader = New PdfReader(rutaPDF)
            End If

            Dim stamper As PdfStamper
            Dim bFallo As Boolean = False

            ' Created before the Try and always in append mode, so earlier revisions and
            ' signatures are kept and no encryption is applied.
            stamper = PdfStamper.CreateSignature(reader, fsNuevoPDF, vbNullChar, Nothing, True)
            Try
                Dim esPDFADocument As Boolean
                ' Stream input is treated as non-PDF/A, so oMetaDatos metadata is applied to it
                ' whenever it has been initialised.
                If Not IsNothing(PDFstream) Then
                    esPDFADocument = False 'No se añaden los metadatos (Posiblemente porque ya se hayan realizado en otro proceso y sea PDF/A)
                Else
                    esPDFADocument = IsPDFADocument(reader)
                End If

                If esPDFADocument = False Then
                    If oMetaDatos.bYaInicializado Then
                        stamper.MoreInfo = oMetaDatos.ObtenerInfo()
                        stamper.XmpMetadata = oMetaDatos.ObtenerStream
                    End If
                End If

                Dim keyStore As Pkcs12Store

                If bUsuario Then
                    ' The keystore is read while the file is open; the Using closes it before
                    ' signing starts.
                    Using fsCertificado As New FileStream(rutaCertificado, IO.FileMode.Open, IO.FileAccess.Read)
                        keyStore = New Pkcs12Store(fsCertificado, Password.ToCharArray())
                    End Using
                Else


                End If

                Dim appearance As PdfSignatureAppearance = stamper.SignatureAppearance
                If bUsuario Then
                    Dim alias2 As String
                    Dim tmp As IEnumerator = keyStore.Aliases.GetEnumerator
                    While tmp.MoveNext
                        alias2 = CStr(tmp.Current)
                        If keyStore.IsKeyEntry(alias2) Then
                            Exit While
                        End If
                    End While

                    ' Key and chain come from the same alias, so certChain(0) matches the private
                    ' key used by iText.
                    Dim pk As Org.BouncyCastle.Crypto.AsymmetricKeyParameter = keyStore.GetKey(alias2).Key
                    Dim lCertificadoSinParse As X509CertificateEntry() = keyStore.GetCertificateChain(alias2)

                    Dim certChain As Org.BouncyCastle.X509.X509Certificate() = New Org.BouncyCastle.X509.X509Certificate(lCertificadoSinParse.Length - 1) {}
                    For k As Integer = 0 To lCertificadoSinParse.Length - 1
                        certChain(k) = lCertificadoSinParse(k).Certificate
                    Next

                    appearance.SetCrypto(pk, certChain, Nothing, PdfSignatureAppearance.WINCER_SIGNED)
                    appearance.Reason = m_RazondeFirma
                    appearance.Location = m_Localizacion

                    If FirmaVisible Then
                        If esPDFADocument Then
                            prepararFirmaVisiblePDFA(reader, appearance)
                            Dim oMetadatosDocumento As New CMetaDatos(reader.Info)
                            Dim ValorMetaCSV As String = oMetadatosDocumento.ObtenerMetadato(C_TituloMetadatoCSV)
                            If ValorMetaCSV <> "" Then '(Si el valor del csv viene metido en los medatos del documento se pone el de los metadatos)
                                CSV = ValorMetaCSV
                            End If
                        End If

                        Dim NombreFirmante As String = iTextSharp.text.pdf.PdfPKCS7.GetSubjectFields(certChain(0)).GetField("CN")
                        realizarRectanguloFirmaVisible(appearance, NombreFirmante, CSV)
                    End If

                    ' As in firmarYEncriptarPDF, the key is repackaged into an in-memory PKCS#12
                    ' and signing is handed to TSASign, so the stamper is not closed later.
                    If usarServicioSelladoTiempo Then

                        Dim store2 As New Pkcs12Store()
                        Dim friendlyName As String = certChain(0).SubjectDN.ToString
                        Dim certEntry As New X509CertificateEntry(certChain(0))
                        store2.SetCertificateEntry(friendlyName, certEntry)
                        store2.SetKeyEntry(friendlyName, New AsymmetricKeyEntry(pk), New X509CertificateEntry() {certEntry})
                        Dim sr As New Org.BouncyCastle.Security.SecureRandom
                        Dim ms As New MemoryStream()
                        store2.Save(ms, Password.ToCharArray(), sr)

                        Dim certDuplicado As New X509Certificate2(ms.ToArray(), Password, X509KeyStorageFlags.Exportable)

                        TSASign.SignHashed(certDuplicado, certChain, appearance, WebSelladoTiempo, UsuarioSelladoTiempo, PasswordSelladoTiempo)
                    End If

                Else

                    Dim dic2 As New PdfDictionary()
                    Try

                        If Not bFallo Then
                            'Elimina la parte de la informacion del certificado
                            Dim cp As New X509CertificateParser()
                            ' Only the signer certificate is embedded; a Nothing key leaves the
                            ' signature to be computed externally below.
                            Dim chain As Org.BouncyCastle.X509.X509Certificate() = New Org.BouncyCastle.X509.X509Certificate() {cp.ReadCertificate(cert.RawData)}
                            appearance.SetCrypto(Nothing, chain, Nothing, PdfSignatureAppearance.WINCER_SIGNED)
                            appearance.Reason = m_RazondeFirma
                            appearance.Location = m_Localizacion

                            If FirmaVisible Then
                                If esPDFADocument Then
                                    prepararFirmaVisiblePDFA(reader, appearance)
                                    Dim oMetadatosDocumento As New CMetaDatos(reader.Info)
                                    Dim ValorMetaCSV As String = oMetadatosDocumento.ObtenerMetadato(C_TituloMetadatoCSV)
                                    If ValorMetaCSV <> "" Then '(Si el valor del csv viene metido en los medatos del documento se pone el de los metadatos)
                                        CSV = ValorMetaCSV
                                    End If
                                End If


                                Dim NombreFirmante As String = iTextSharp.text.pdf.PdfPKCS7.GetSubjectFields(chain(0)).GetField("CN")
                                realizarRectanguloFirmaVisible(appearance, NombreFirmante, CSV)
                            End If

                            If usarServicioSelladoTiempo = False Then
                                Dim dic As PdfSignature = New PdfSignature(PdfName.ADOBE_PPKMS, PdfName.ADBE_PKCS7_SHA1)
                                dic.Date = New PdfDate(appearance.SignDate)
                                dic.Name = iTextSharp.text.pdf.PdfPKCS7.GetSubjectFields(chain(0)).GetField("CN")
                                If appearance.Reason <> Nothing AndAlso appearance.Reason <> "" Then
                                    dic.Reason = appearance.Reason
                                End If
                                If appearance.Location <> Nothing AndAlso appearance.Location <> "" Then
                                    dic.Location = appearance.Location
                                End If
                                appearance.CryptoDictionary = dic

                                'Comienza la firma
                                Dim estimatedSize As Integer = 4000
                                Dim exc As New Hashtable()
                                ' The same 8002-character reservation as in firmarYEncriptarPDF:
                                ' 4000 bytes as hex plus two delimiters.
                                exc(PdfName.CONTENTS) = estimatedSize * 2 + 2
                                appearance.PreClose(exc)

                                Dim hash As System.Security.Cryptography.HashAlgorithm = New System.Security.Cryptography.SHA1CryptoServiceProvider()

                                Dim rg As Stream = appearance.RangeStream
                                Dim length As Integer = 0
                                Dim buf As Byte() = New Byte(8191) {}
                                length = rg.Read(buf, 0, 8192)

                                ' Each chunk read from the range stream is added to the SHA-1
                                ' state; a Read returning 0 ends the loop.
                                While length > 0
                                    hash.TransformBlock(buf, 0, length, buf, 0)
                                    length = rg.Read(buf, 0, 8192)
                                End While


                                hash.TransformFinalBlock(buf, 0, 0)

                                'Realiza la firma propiamente dicha
                                Dim pk2 As Byte() = SignMsg(hash.Hash, cert, False)

                                ' The signature is zero-padded to the reserved size; anything
                                ' longer than 4000 bytes throws and ends as code 5.
                                Dim outp(estimatedSize - 1) As Byte
                                System.Array.Copy(pk2, 0, outp, 0, pk2.Length)

                                dic2.Put(PdfName.CONTENTS, New PdfString(outp).SetHexWriting(True))
                                appearance.Close(dic2)
                            Else

                                TSASign.SignHashed(cert, chain, appearance, WebSelladoTiempo, UsuarioSelladoTiempo, PasswordSelladoTiempo)

                            End If

                        End If

                    Catch ew As WebException

                        ' A failed time-stamp request becomes code 11 below.
                        bFalloTSA = True
                        bFallo = True
                    Catch ex As Exception
                        m_UltimaExcepcion = ex.Message
                        bFallo = True
                    End Try

                    Try
                        If bUsuario AndAlso Not usarServicioSelladoTiempo Then
                            appearance.Close(dic2)
                        End If
                    Catch
                        ' A failure here is reported as code 5 without keeping the exception
                        ' message.
                        bFallo = True
                    End Try
                End If

                If bFallo = False Then
                    Try
                        If bUsuario = False Then
                            File.Copy(rutaNuevoPDF, rutaPDF, True)
                        End If
                    Catch ex As Exception
                        ' The original stays unsigned, so the call fails.
                        iExcepcion = 5
                    End Try
                Else
                    ' A time-stamp failure reports 11; any other inner failure reports 5.
                    If bFalloTSA Then
                        m_UltimaExcepcion = Excepciones(11)
                        iExcepcion = 11
                    Else
                        m_UltimaExcepcion = Excepciones(5)
                        iExcepcion = 5
                    End If

                End If

            Catch ew As WebException
                bFallo = True
                m_UltimaExcepcion = Excepciones(11)
                iExcepcion = 11
            Catch ex As Exception
                bFallo = True
                ' Unlike firmarYEncriptarPDF, the exception text is appended to the table message,
                ' although the final assignment below replaces it.
                m_UltimaExcepcion = Excepciones(5) + ". " + ex.Message
                iExcepcion = 5
            Finally
                ' The stamper is closed only for a file certificate without time stamping; this
                ' close writes the iText-computed signature.
                If bUsuario Then
                    If usarServicioSelladoTiempo = False Then
                        stamper.Close()
                    End If

                    ' The copy is skipped with stream input, because rutaPDF was already the
                    ' output file.
                    If bFallo = False AndAlso IsNothing(PDFstream) Then
                        File.Copy(rutaNuevoPDF, rutaPDF, True)
                    End If
                End If

                Try
                    ' With stream input, rutaNuevoPDF is the real output, so it must not be
                    ' deleted.
                    If IsNothing(PDFstream) Then
                        File.Delete(rutaNuevoPDF)
                    End If
                Catch
                    Try
                        fsNuevoPDF.Close()
                        If IsNothing(PDFstream) Then
                            File.Delete(rutaNuevoPDF)
                        End If
                    Catch ex As Exception
                    End Try
                End Try

            End Try

            ' Always re-reads the message from the final code, so success leaves Excepciones(0).
            m_UltimaExcepcion = Excepciones(iExcepcion)
            Return iExcepcion


    End Function
#End Region
    ''' <summary>
    ''' Returns a new collection with every certificate from the current user's personal store, so
    ''' the caller can change the collection without altering the store.
    ''' </summary>
    Function ObtenerCertificados() As X509Certificate2Collection
        Dim CertificadosTodos As New X509Certificate2Collection()

        ' The parameterless X509Store is the current user's personal (My) store, the same store
        ' searched by the signing methods.
        Dim store As New X509Store()
        store.Open(OpenFlags.ReadOnly)

        Dim enume As X509Certificate2Enumerator = store.Certificates.GetEnumerator

        ' Each certificate is added in enumeration order; an empty store yields an empty
        ' collection.
        While enume.MoveNext
            Dim certificado As X509Certificates.X509Certificate = enume.Current
            CertificadosTodos.Add(certificado)
        End While

        Return CertificadosTodos
    End Function

End Class
