' Signs, encrypts or updates the metadata of a PDF in place. Each method writes a new copy to a
' sibling path made of the original path plus a suffix, copies it over the original only when
' every step succeeded, and deletes the temporary file in a Finally. The signing methods ask
' SeleccionarCertificado for a certificate, optionally compute a CSV value and draw a visible
' signature. They then either sign a SHA-1 hash of the reserved byte range through SignMsg, or
' hand the appearance to TSASign for a time-stamped signature. Shared class state drives them: the
' validado gate, oMetaDatos, the CSV and visible-text settings, the time-stamp settings, and
' m_UltimaExcepcion, which holds the message whenever a method returns False.
Imports System.Net
Imports System.IO

Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.xml.xmp

Imports Org.BouncyCastle.X509
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Asn1
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Security

Imports System.Security.Cryptography
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Crypto.Engines


Partial Public Class PdfNet

#Region "Declaraciones"

#End Region

#Region "Parametros"

    '**************************************## Datos de la firma ##****************************************

#End Region

#Region "Firma PDF"
    ''' <summary>
    ''' Exposed to COM, so callers get only a Boolean back and must read m_UltimaExcepcion for the
    ''' reason of a failure.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function firmarPDF(ByVal rutaPDF As String, ByVal FirmaVisible As Boolean) As Boolean
        ' Gate on the class-level validado flag: when it is False nothing is opened or written,
        ' and the stored message Excepciones(10) is reported.
        If (validado = False) Then
            m_UltimaExcepcion = Excepciones(10)
            Return False
        End If


        'Inicializamos a no fallo
        Dim fallo As Boolean = False
        'Codigo de error si lo hubiera
        Dim codigoError As Integer = 0

        ' The temporary output sits next to the input, e.g. "C:\docs\a.pdf" becomes
        ' "C:\docs\a.pdffirmado", so the later File.Copy stays on the same folder.
        Dim rutaPDFTemp As String = rutaPDF & "firmado"


        ' Opened before the Try, so an error creating the temporary file is not caught here and
        ' reaches the caller directly.
        Dim fs As New FileStream(rutaPDFTemp, FileMode.Create, FileAccess.Write)
        'Ejecutamos siempre el finally tanto si ha fallado como sino...
        Try


            'Creamos el objeto PdfReader apuntando al fichero sin firmar
            Dim reader As New PdfReader(rutaPDF)
            ' The PDF/A check decides three things below: whether document metadata is touched,
            ' whether the PDF/A visible-signature preparation runs, and whether an existing CSV
            ' value is reused.
            Dim esPDFADocument As Boolean = IsPDFADocument(reader)
            'En el objeto PdfStamper introducimos el fichero a firmar, el fichero de salida
            'generado y los componentes necesarios para poder realizar la firma con un certificado
            Dim stamper As PdfStamper = PdfStamper.CreateSignature(reader, fs, ControlChars.NullChar, Nothing, True)

            'Establecemos los metadatos si es que ya estaban inicializados
            If esPDFADocument = False Then
                ' The first assignment of metadata happens before a certificate is chosen, so the
                ' stamper carries the current metadata even if the signing path is abandoned.
                If oMetaDatos.bYaInicializado Then
                    stamper.MoreInfo = oMetaDatos.ObtenerInfo()
                    stamper.XmpMetadata = oMetaDatos.ObtenerStream()
                End If
            End If

            ' The appearance belongs to the stamper; closing it later is what writes the signed
            ' file into fs.
            Dim appearance As PdfSignatureAppearance = stamper.SignatureAppearance

            ' A True value means SeleccionarCertificado gave no usable certificate, e.g. the user
            ' cancelled.
            Dim fallo_Certificado_no_encontrado As Boolean

            ' Errors from this point on are turned into fallo = True with a message, instead of
            ' leaving the method, so the copy step below is skipped.
            Try

                ' Leer certificado
                Dim almacen As X509Certificates.X509Store = Nothing
                Dim certificado As X509Certificates.X509Certificate2 = Nothing
                ' A failure while choosing the certificate returns at once; the outer Finally
                ' still deletes the temporary file.
                Try
                    almacen = New X509Certificates.X509Store()
                    almacen.Open(X509Certificates.OpenFlags.ReadOnly)

                    ' A result of zero or less counts as a selected certificate; any positive
                    ' result counts as cancelled or not found.
                    If SeleccionarCertificado(certificado) <= 0 Then
                        fallo_Certificado_no_encontrado = False
                    Else
                        'Terminamos si hemos cancelado la operacion
                        fallo_Certificado_no_encontrado = True
                    End If
                Catch ex As Exception
                    ' The raw exception text becomes the reported message.
                    m_UltimaExcepcion = ex.Message
                    codigoError = 500
                    Return False
                Finally
                    almacen.Close()
                End Try

                'Si hemos podido leer el certificado continuamos...
                If Not fallo_Certificado_no_encontrado Then


                    Dim textoCSVDocumento As String = String.Empty

                    ' The CSV value is computed only when it is needed: either as a metadata entry
                    ' or because the custom visible text contains the $CSV$ placeholder.
                    If ponerMetadatoCSV OrElse _
                        (MostrarTextoPersonalizadoFirmaVisible AndAlso _
                        TextoPersonalizadoFirmaVisible.Contains("$CSV$")) Then
                        ' The value depends on both the certificate and the unsigned file at
                        ' rutaPDF, which is still intact because output goes to the temporary
                        ' path.
                        textoCSVDocumento = obtenerHashDocumentoYCertificado(certificado, rutaPDF)
                    End If

                    'Añadimos el metadato de PdfNet en caso de ser indicado
                    If Not esPDFADocument Then
                        ' Removing the entry before adding it keeps a single CSV entry when the
                        ' document was already signed once. An empty result leaves any previous
                        ' value in place.
                        If ponerMetadatoCSV = True Then
                            If Not String.IsNullOrEmpty(textoCSVDocumento) Then
                                oMetaDatos.EliminarMetaDato(C_TituloMetadatoCSV)
                                oMetaDatos.AnnadirMetaDato(C_TituloMetadatoCSV, textoCSVDocumento)
                            End If
                        End If

                        ' Metadata is assigned again so the stamper gets the version that now
                        ' includes the CSV entry; the assignment at the top would otherwise win.
                        If oMetaDatos.bYaInicializado Then
                            stamper.MoreInfo = oMetaDatos.ObtenerInfo()
                            stamper.XmpMetadata = oMetaDatos.ObtenerStream()
                        End If
                    End If

                    ' The .NET certificate is converted to a BouncyCastle certificate because
                    ' iTextSharp's signing API works with that type.
                    Dim cp As X509CertificateParser = New X509CertificateParser
                    ' The chain holds only the signer's certificate, with no intermediate or root
                    ' certificates.
                    Dim chain As X509Certificate() = {cp.ReadCertificate(certificado.RawData)}

                    ' No private key is passed. WINCER_SIGNED tells iTextSharp the signature bytes
                    ' will be produced outside it, here by SignMsg or TSASign.
                    appearance.SetCrypto(Nothing, chain, Nothing, PdfSignatureAppearance.WINCER_SIGNED)

                    ' Sets the creator text stored with the signature; only this method sets it.
                    appearance.SignatureCreator = "iTextSharp 4.1.6 (c) 1T3XT BVBA"
                    appearance.Reason = m_RazondeFirma
                    appearance.Location = m_Localizacion

                    ' A visible signature draws a rectangle on the page with the signer's common
                    ' name and the CSV text; an invisible one skips straight to signing.
                    If FirmaVisible = True Then

                        ' Only PDF/A documents get the extra preparation step and have their CSV
                        ' value taken from the document's existing Info.
                        If esPDFADocument Then

                            'Añadimos el datatype a la firma visible
                            prepararFirmaVisiblePDFA(reader, appearance)
                            'Comprobamos que no tiene ya el metadato CSV
                            Dim oMetadatosDocumento As New CMetaDatos(reader.Info)
                            Dim valorCSV As String = oMetadatosDocumento.ObtenerMetadato(C_TituloMetadatoCSV)
                            ' When the PDF/A document already has a CSV entry, the visible text
                            ' shows that stored value instead of the freshly computed one, since
                            ' PDF/A metadata is never rewritten here.
                            If valorCSV <> "" Then
                                textoCSVDocumento = valorCSV
                            End If

                        End If

                        ' The subject's CN field becomes the title shown in the visible rectangle.
                        Dim titulo As String = PdfPKCS7.GetSubjectFields(chain(0)).GetField("CN")
                        realizarRectanguloFirmaVisible(appearance, titulo, textoCSVDocumento)
                    End If


                    ' Without a time-stamp service, the signature dictionary and the PKCS#7
                    ' contents are built by hand. Otherwise TSASign does the whole job.
                    If Not usarServicioSelladoTiempo Then
                        ' Declares an adbe.pkcs7.sha1 signature, which matches the SHA-1 digest
                        ' computed below.
                        Dim dic As PdfSignature = New PdfSignature(iTextSharp.text.pdf.PdfName.ADOBE_PPKMS, PdfName.ADBE_PKCS7_SHA1)
                        dic.Date = New PdfDate(appearance.SignDate)
                        dic.Name = PdfPKCS7.GetSubjectFields(chain(0)).GetField("CN")
                        If appearance.Reason IsNot Nothing Then
                            dic.Reason = appearance.Reason
                        End If
                        If appearance.Location IsNot Nothing Then
                            dic.Location = appearance.Location
                        End If
                        appearance.CryptoDictionary = dic

                        ' Space reserved for the PKCS#7 blob in bytes. A SignMsg result longer
                        ' than 4000 bytes makes Array.Copy throw, and that is reported as a
                        ' failure below.
                        Dim estimatedSize As Integer = 4000
                        Dim exc As Hashtable = New Hashtable()
                        ' The Contents placeholder is written as hex, two characters per byte plus
                        ' the two angle brackets: 4000 * 2 + 2 = 8002 characters.
                        exc(PdfName.CONTENTS) = (estimatedSize * 2 + 2)
                        ' PreClose lays out the file with the reserved gap, so RangeStream can
                        ' then give every byte except that gap.
                        appearance.PreClose(exc)

                        Dim hash As HashAlgorithm = New SHA1CryptoServiceProvider()

                        ' The range stream is read in 8192-byte blocks and fed into the hash. A
                        ' file of 20000 signed bytes takes reads of 8192, 8192 and 3616, then 0
                        ' ends the loop.
                        Dim rg As Stream = appearance.RangeStream
                        Dim totalRead As Integer = 0
                        Dim buff() As Byte = New Byte((8192) - 1) {}
                        totalRead = rg.Read(buff, 0, 8192)
                        Do While totalRead > 0
                            hash.TransformBlock(buff, 0, totalRead, buff, 0)
                            totalRead = rg.Read(buff, 0, 8192)
                        Loop
                        ' A zero-length final block completes the digest; hash.Hash then holds the
                        ' 20-byte SHA-1 value.
                        hash.TransformFinalBlock(buff, 0, 0)

                        Dim pk7 As Byte()
                        ' The PKCS#7 blob is produced from the precomputed digest rather than from
                        ' the document bytes.
                        pk7 = SignMsg(hash.Hash, certificado, False)


                        ' The buffer is exactly 4000 bytes and zero padded after the blob, so its
                        ' hex form fills the 8002-character gap reserved by PreClose.
                        Dim oSign As Byte() = New Byte((estimatedSize - 1)) {}
                        Dim dictionary As PdfDictionary = New PdfDictionary()
                        Array.Copy(pk7, 0, oSign, 0, pk7.Length)

                        dictionary.Put(iTextSharp.text.pdf.PdfName.CONTENTS, New PdfString(oSign).SetHexWriting(True))
                        ' Writes the contents into the reserved gap and finishes the stamper,
                        ' completing the signed file in the temporary path.
                        appearance.Close(dictionary)
                    Else

                        'The actual timestamp is retrieved and inserted on the signature
                        TSASign.SignHashed(certificado, chain, appearance, WebSelladoTiempo, UsuarioSelladoTiempo, PasswordSelladoTiempo)

                    End If ' servicio de Selladotiempo

                Else 'Se marca fallo si ponemos el certificado incorrecto

                    'Añadimos el metadato de PdfNet en caso de ser indicado
                    If Not esPDFADocument Then
                        ' On the cancelled path metadata is still assigned, but fallo = True below
                        ' keeps the temporary file from replacing the original.
                        If oMetaDatos.bYaInicializado Then
                            stamper.MoreInfo = oMetaDatos.ObtenerInfo()
                            stamper.XmpMetadata = oMetaDatos.ObtenerStream()
                        End If
                    End If

                    fallo = True
                End If


            Catch ec As System.Net.WebException
                ' Network failures get the fixed message Excepciones(11) instead of the exception
                ' text.
                m_UltimaExcepcion = Excepciones(11)
                fallo = True
            Catch ex As Exception
                m_UltimaExcepcion = ex.Message()
                fallo = True
            End Try


            'Operaciones de la copia
            If Not fallo Then

                'Copiamos al destino
                Try
                    ' Overwrites the original with the signed copy; only after this succeeds does
                    ' the method return True.
                    File.Copy(rutaPDFTemp, rutaPDF, True)
                Catch ex As Exception
                    ' The original stays unsigned, so the call fails. The Finally still removes the
                    ' temp file.
                    m_UltimaExcepcion = ex.Message
                    ' Returning inside the Try still runs the Finally, which removes the temporary
                    ' file.
                    Return False
                End Try

            Else
                ' Any failure recorded above ends here with the message already stored in
                ' m_UltimaExcepcion.
                Return False
            End If

        Catch ex As Exception
            m_UltimaExcepcion = ex.Message
            ' Catches errors raised before the inner handler, e.g. while opening the PDF or
            ' creating the stamper.
            Return False
        Finally

            ' The temporary file is always removed, whether the call succeeded or not.
            Try
                'Liberamos el archivo temporal
                File.Delete(rutaPDFTemp)

            Catch ex As Exception
                ' If deletion fails, e.g. while fs still holds the file, the method waits 50 ms,
                ' closes fs and tries once more; a second failure is ignored.
                System.Threading.Thread.Sleep(50)
                Try
                    fs.Close()
                    File.Delete(rutaPDFTemp)
                Catch ex2 As Exception
                End Try
            End Try


        End Try


        ' Reached only when signing and the copy over the original both succeeded.
        Return True


    End Function

    ''' <summary>
    ''' Rewrites the document with the current oMetaDatos values and reports success as True.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function agnadirMetadatos(ByVal rutaPDF As String) As Boolean
        'Inicializamos a no fallo
        Dim fallo As Boolean = False

        ' The output goes to a sibling path, e.g. "a.pdf" becomes "a.pdfmetadatos".
        Dim rutaPDFSinMetaDatos As String = rutaPDF & "metadatos"

        'Por defecto el documento no tiene el formato PDFA
        Dim esPDFADocument As Boolean = False

        ' Both streams are disposed when their Using blocks end, before the Finally below. This
        ' matters because the copy reads the output and overwrites the input file.
        Try

            ' The input is opened read-only and shared for reading, while the output allows no
            ' sharing until it is closed.
            Using stream As Stream = New FileStream(rutaPDF, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using streamSalida As Stream = New FileStream(rutaPDFSinMetaDatos, FileMode.Create, FileAccess.Write, FileShare.None)

                    'Creamos el objeto PdfReader apuntando al fichero original
                    Dim reader As New PdfReader(stream)

                    ' For a PDF/A document nothing is written: the output stays empty, no copy is
                    ' made, and the method still returns True.
                    esPDFADocument = IsPDFADocument(reader)
                    If esPDFADocument = False Then

                        ' A plain, non-append stamper rewrites the whole document into
                        ' streamSalida.
                        Dim stamper As New PdfStamper(reader, streamSalida)

                        'Añadimos el metadato de PdfNet en caso de ser indicado
                        If oMetaDatos.bYaInicializado Then
                            ' With metadata not yet initialised, the stamper just copies the
                            ' document unchanged.
                            Dim DatosPrevios As Hashtable = oMetaDatos.ObtenerInfo()

                            stamper.MoreInfo = DatosPrevios
                            stamper.XmpMetadata = oMetaDatos.ObtenerStream()

                        End If

                        ' Closing the stamper writes the output file; it must happen before the
                        ' Using blocks dispose the streams.
                        stamper.Close()
                    End If

                End Using
            End Using

        Catch ex As Exception
            ' Any failure to read or write leaves the original file untouched because the copy
            ' below is skipped.
            fallo = True
            m_UltimaExcepcion = ex.Message()
        Finally
            Try
                ' The copy happens only after a successful rewrite of a non-PDF/A document.
                If Not fallo AndAlso Not esPDFADocument Then
                    File.Copy(rutaPDFSinMetaDatos, rutaPDF, True)
                End If
            Catch ex As Exception
                ' A failed copy turns the result into False even though the rewrite itself worked.
                fallo = True
                m_UltimaExcepcion = ex.Message()
            End Try
            Try

                ' The temporary output is always deleted; any error while deleting is ignored.
                File.Delete(rutaPDFSinMetaDatos)
            Catch
            End Try
        End Try

        ' True exactly when no step set fallo.
        Return fallo = False

    End Function

    ''' <summary>
    ''' Encrypts the document with AES-128 in place, using separate owner and user passwords.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function encriptarPDF(ByVal rutaPDF As String, _
                                 ByVal passwordEncriptacionPropietario As String, _
                                 ByVal passwordEncriptacionUsuario As String) As Boolean
        'Inicializamos a no fallo
        Dim fallo As Boolean = False

        ' Sibling output path, e.g. "a.pdf" becomes "a.pdfencriptado".
        Dim rutaPDFEncriptado As String = rutaPDF & "encriptado"

        'Por defecto el documento no tiene el formato PDFA
        Dim esPDFADocument As Boolean = False


        ' As in agnadirMetadatos, the Using blocks close both files before the Finally copies and
        ' deletes.
        Try
            ' The input is opened read-only and shared for reading; the output allows no sharing
            ' until it is closed.
            Using stream As Stream = New FileStream(rutaPDF, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using streamEncriptado As Stream = New FileStream(rutaPDFEncriptado, FileMode.Create, FileAccess.Write, FileShare.None)

                    ' The owner password is passed so an input that is already protected with it
                    ' can be opened. Encoding.ASCII turns any non-ASCII character into '?', for
                    ' the reader and the encryption alike.
                    Dim reader As New PdfReader(stream, System.Text.Encoding.ASCII.GetBytes(passwordEncriptacionPropietario))

                    'No se encripta si el documento es PDFA
                    esPDFADocument = IsPDFADocument(reader)
                    ' PDF/A documents are not encrypted and are left as they are, with a True
                    ' result.
                    If esPDFADocument = False Then


                        ' A non-append stamper rewrites the whole document into the encrypted
                        ' output.
                        Dim stamper As New PdfStamper(reader, streamEncriptado)
                        ' The user password opens the document with printing as the only granted
                        ' permission. The owner password grants full rights.
                        stamper.SetEncryption(System.Text.Encoding.ASCII.GetBytes(passwordEncriptacionUsuario), System.Text.Encoding.ASCII.GetBytes(passwordEncriptacionPropietario), PdfWriter.ALLOW_PRINTING, PdfWriter.ENCRYPTION_AES_128)

                        'Añadimos el metadato de PdfNet en caso de ser indicado
                        If oMetaDatos.bYaInicializado Then
                            Dim DatosPrevios As Hashtable = oMetaDatos.ObtenerInfo()
                            ' The metadata is written with the encrypted document whenever
                            ' oMetaDatos is initialised.
                            stamper.MoreInfo = DatosPrevios
                            stamper.XmpMetadata = oMetaDatos.ObtenerStream()
                        End If

                        ' Closing the stamper writes the encrypted file before the streams are
                        ' disposed.
                        stamper.Close()

                    End If
                End Using
            End Using

        Catch ex As Exception
            ' On error the original file is left as it was and the reason is stored for the COM
            ' caller.
            fallo = True
            m_UltimaExcepcion = ex.Message()
        Finally
            Try

                ' The original is replaced only after a successful encryption of a non-PDF/A
                ' document.
                If Not fallo AndAlso Not esPDFADocument Then
                    File.Copy(rutaPDFEncriptado, rutaPDF, True)
                End If
            Catch ex As Exception
                ' A failed copy also turns the result into False.
                fallo = True
                m_UltimaExcepcion = ex.Message
            End Try
            Try

                ' Removes the temporary encrypted copy whatever the outcome; errors here are
                ' ignored.
                File.Delete(rutaPDFEncriptado)
            Catch
            End Try
        End Try

        ' True exactly when neither encryption nor the copy failed.
        Return fallo = False

    End Function

    ''' <summary>
    ''' Same flow as firmarPDF, except that the document is also encrypted while it is signed,
    ''' unless it is PDF/A.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function firmarYEncriptarPDF(ByVal rutaPDF As String, ByVal FirmaVisible As Boolean, _
                             ByVal passwordEncriptacionPropietario As String, _
                             ByVal passwordEncriptacionUsuario As String) As Boolean
        ' Same validado gate as firmarPDF; nothing is touched when the flag is False.
        If (validado = False) Then
            m_UltimaExcepcion = Excepciones(10)
            Return False
        End If


        'Inicializamos a no fallo
        Dim fallo As Boolean = False
        'Codigo de error si lo hubiera
        Dim codigoError As Integer = 0

        ' Same temporary-path scheme as firmarPDF, so both methods use the same sibling file name
        ' for a given input.
        Dim rutaPDFTemp As String = rutaPDF & "firmado"


        ' Opened outside the Try, as in firmarPDF, so an error creating it reaches the caller.
        Dim fs As New FileStream(rutaPDFTemp, FileMode.Create, FileAccess.Write)
        'Ejecutamos siempre el finally tanto si ha fallado como sino...

        Try


            'Creamos el objeto PdfReader apuntando al fichero sin firmar
            Dim reader As New PdfReader(rutaPDF, System.Text.Encoding.ASCII.GetBytes(passwordEncriptacionPropietario))

            'En el objeto PdfStamper introducimos el fichero a firmar, el fichero de salida
            'generado y los componentes necesarios para poder realizar la firma con un certificado
            Dim stamper As PdfStamper
            ' PDF/A input is signed in append mode and left unencrypted. Other input is rewritten
            ' in full, which iTextSharp requires in order to apply encryption.
            Dim esPDFADocument As Boolean = IsPDFADocument(reader)
            If esPDFADocument Then
                'No se puede añadir una encriptacion a un PDFA documento
                stamper = PdfStamper.CreateSignature(reader, fs, ControlChars.NullChar, Nothing, True)
            Else
                stamper = PdfStamper.CreateSignature(reader, fs, ControlChars.NullChar, Nothing, False)
                ' Same settings as encriptarPDF: user password with printing only, owner password,
                ' and AES-128.
                stamper.SetEncryption(System.Text.Encoding.ASCII.GetBytes(passwordEncriptacionUsuario), System.Text.Encoding.ASCII.GetBytes(passwordEncriptacionPropietario), _
                                  PdfWriter.ALLOW_PRINTING, PdfWriter.ENCRYPTION_AES_128)
            End If

            'Establecemos los metadatos si es que ya estaban inicializados
            If esPDFADocument = False Then
                ' The current metadata is set before the certificate choice, as in firmarPDF.
                If oMetaDatos.bYaInicializado Then
                    stamper.MoreInfo = oMetaDatos.ObtenerInfo()
                    stamper.XmpMetadata = oMetaDatos.ObtenerStream()
                End If
            End If
            ' Closing this appearance later writes the signed and encrypted file into fs.
            Dim appearance As PdfSignatureAppearance = stamper.SignatureAppearance

            ' True means no usable certificate was obtained.
            Dim fallo_Certificado_no_encontrado As Boolean

            Try

                ' Leer certificado
                Dim almacen As X509Certificates.X509Store = Nothing
                Dim certificado As X509Certificates.X509Certificate2 = Nothing
                ' Any failure here returns at once; the outer Finally still deletes the temporary
                ' file.
                Try
                    almacen = New X509Certificates.X509Store()
                    almacen.Open(X509Certificates.OpenFlags.ReadOnly)

                    ' Zero or less counts as a selected certificate; a positive result as
                    ' cancelled or not found.
                    If SeleccionarCertificado(certificado) <= 0 Then
                        fallo_Certificado_no_encontrado = False
                    Else
                        'Terminamos si hemos cancelado la operacion
                        fallo_Certificado_no_encontrado = True
                    End If
                Catch ex As Exception
                    ' The exception text is stored and the method returns without signing.
                    m_UltimaExcepcion = ex.Message
                    codigoError = 500
                    Return False
                Finally
                    almacen.Close()
                End Try

                'Si hemos podido leer el certificado continuamos...
                If Not fallo_Certificado_no_encontrado Then


                    ' Stays empty unless the CSV value is needed for metadata or for the $CSV$
                    ' placeholder.
                    Dim textoCSVDocumento As String = String.Empty

                    ' The CSV value is only computed when one of these two uses requires it.
                    If ponerMetadatoCSV OrElse _
                        (MostrarTextoPersonalizadoFirmaVisible AndAlso _
                        TextoPersonalizadoFirmaVisible.Contains("$CSV$")) Then
                        ' Computed from the certificate and the unsigned input file, which the
                        ' temporary output has not replaced yet.
                        textoCSVDocumento = obtenerHashDocumentoYCertificado(certificado, rutaPDF)
                    End If

                    'Añadimos el metadato de PdfNet en caso de ser indicado
                    If Not esPDFADocument Then
                        If ponerMetadatoCSV = True Then
                            ' The old CSV entry is replaced only when a new value exists.
                            If Not String.IsNullOrEmpty(textoCSVDocumento) Then
                                ' Removing before adding keeps a single CSV entry.
                                oMetaDatos.EliminarMetaDato(C_TituloMetadatoCSV)
                                oMetaDatos.AnnadirMetaDato(C_TituloMetadatoCSV, textoCSVDocumento)
                            End If
                        End If

                        ' Metadata is set again so the encrypted output includes the CSV entry.
                        If oMetaDatos.bYaInicializado Then
                            stamper.MoreInfo = oMetaDatos.ObtenerInfo()
                            stamper.XmpMetadata = oMetaDatos.ObtenerStream()
                        End If
                    End If

                    Dim cp As X509CertificateParser = New X509CertificateParser
                    ' A chain with only the signer's certificate, converted for iTextSharp.
                    Dim chain As X509Certificate() = {cp.ReadCertificate(certificado.RawData)}

                    ' No private key is passed; the signature bytes come from SignMsg or TSASign.
                    appearance.SetCrypto(Nothing, chain, Nothing, PdfSignatureAppearance.WINCER_SIGNED)

                    appearance.Reason = m_RazondeFirma
                    appearance.Location = m_Localizacion

                    If FirmaVisible = True Then

                        ' For PDF/A the visible signature gets the extra preparation, and an
                        ' existing CSV value from the document's Info takes priority.
                        If esPDFADocument Then

                            'Añadimos el datatype a la firma visible
                            prepararFirmaVisiblePDFA(reader, appearance)
                            'Comprobamos que no tiene ya el metadato CSV
                            Dim oMetadatosDocumento As New CMetaDatos(reader.Info)
                            Dim valorCSV As String = oMetadatosDocumento.ObtenerMetadato(C_TituloMetadatoCSV)
                            ' A non-empty stored CSV value replaces the computed one in the
                            ' visible text.
                            If valorCSV <> "" Then
                                textoCSVDocumento = valorCSV
                            End If

                        End If

                        ' The signer's CN is the title of the visible rectangle.
                        Dim titulo As String = PdfPKCS7.GetSubjectFields(chain(0)).GetField("CN")
                        realizarRectanguloFirmaVisible(appearance, titulo, textoCSVDocumento)
                    End If


                    ' Asks iTextSharp for its older layered appearance instead of the Acrobat 6
                    ' layout; firmarPDF does not set this.
                    appearance.Acro6Layers = False

                    If Not usarServicioSelladoTiempo Then
                        ' Declares an adbe.pkcs7.sha1 signature, matching the SHA-1 digest below.
                        Dim dic As PdfSignature = New PdfSignature(iTextSharp.text.pdf.PdfName.ADOBE_PPKMS, PdfName.ADBE_PKCS7_SHA1)
                        dic.Date = New PdfDate(appearance.SignDate)
                        dic.Name = PdfPKCS7.GetSubjectFields(chain(0)).GetField("CN")
                        If appearance.Reason IsNot Nothing Then
                            dic.Reason = appearance.Reason
                        End If
                        If appearance.Location IsNot Nothing Then
                            dic.Location = appearance.Location
                        End If
                        appearance.CryptoDictionary = dic

                        ' Reserves 4000 bytes, shown as 8002 hex characters including the
                        ' brackets.
                        Dim estimatedSize As Integer = 4000
                        Dim exc As Hashtable = New Hashtable()
                        exc(PdfName.CONTENTS) = (estimatedSize * 2 + 2)
                        ' Fixes the file layout around the Contents gap before hashing.
                        appearance.PreClose(exc)

                        Dim hash As HashAlgorithm = New SHA1CryptoServiceProvider()

                        ' Hashes every byte except the reserved gap, in 8192-byte blocks.
                        Dim rg As Stream = appearance.RangeStream
                        Dim totalRead As Integer = 0
                        Dim buff() As Byte = New Byte((8192) - 1) {}
                        totalRead = rg.Read(buff, 0, 8192)
                        Do While totalRead > 0
                            hash.TransformBlock(buff, 0, totalRead, buff, 0)
                            totalRead = rg.Read(buff, 0, 8192)
                        Loop
                        ' Completes the SHA-1 digest of the byte range.
                        hash.TransformFinalBlock(buff, 0, 0)

                        Dim pk7 As Byte()
                        ' Builds the PKCS#7 blob from the digest; a blob over 4000 bytes makes the
                        ' copy below throw.
                        pk7 = SignMsg(hash.Hash, certificado, False)

                        ' Zero padded to exactly 4000 bytes so the hex string fills the reserved
                        ' gap.
                        Dim oSign As Byte() = New Byte((estimatedSize - 1)) {}
                        Dim dictionary As PdfDictionary = New PdfDictionary()
                        Array.Copy(pk7, 0, oSign, 0, pk7.Length)

                        dictionary.Put(iTextSharp.text.pdf.PdfName.CONTENTS, New PdfString(oSign).SetHexWriting(True))
                        ' Writes the contents into the gap and finishes the signed, encrypted
                        ' file.
                        appearance.Close(dictionary)
                    Else

                        'The actual timestamp is retrieved and inserted on the signature
                        TSASign.SignHashed(certificado, chain, appearance, WebSelladoTiempo, UsuarioSelladoTiempo, PasswordSelladoTiempo)

                    End If  'si servicio sellado tiempo

                Else 'Se marca fallo si ponemos el certificado incorrecto

                    'Añadimos el metadato de PdfNet en caso de ser indicado
                    If Not esPDFADocument Then
                        ' The cancelled path still assigns metadata, but fallo = True keeps the
                        ' original file in place.
                        If oMetaDatos.bYaInicializado Then
                            stamper.MoreInfo = oMetaDatos.ObtenerInfo()
                            stamper.XmpMetadata = oMetaDatos.ObtenerStream()
                        End If
                    End If

                    fallo = True
                End If

            Catch wex As System.Net.WebException
                ' Network failures get the fixed message Excepciones(11).
                m_UltimaExcepcion = Excepciones(11)
                fallo = True
            Catch ex As Exception
                m_UltimaExcepcion = ex.Message()
                fallo = True
            End Try


            'Operaciones de la copia
            If Not fallo Then

                'Copiamos al destino
                Try
                    ' Overwrites the original with the signed and encrypted copy.
                    File.Copy(rutaPDFTemp, rutaPDF, True)
                Catch ex As Exception
                    ' The original stays unsigned, so the call fails. The Finally still removes the
                    ' temp file.
                    m_UltimaExcepcion = ex.Message
                    ' The Finally still deletes the temporary file after this return.
                    Return False
                End Try

            Else
                ' Returns False with the message already stored by the handler above.
                Return False
            End If

        Catch ex As Exception
            ' Covers errors before the inner handler, such as a wrong owner password when opening
            ' the reader.
            m_UltimaExcepcion = ex.Message
            Return False
        Finally
            'Liberamos el archivo temporal
            Try
                ' Always removes the temporary file.
                File.Delete(rutaPDFTemp)

            Catch ex As Exception
                ' If deletion fails, waits 50 ms, closes fs and retries once, ignoring any second
                ' error.
                System.Threading.Thread.Sleep(50)
                Try
                    fs.Close()
                    File.Delete(rutaPDFTemp)
                Catch ex2 As Exception
                End Try
            End Try
        End Try

        ' Reached only after signing and the copy over the original both succeeded.
        Return True

    End Function
#End Region

End Class
