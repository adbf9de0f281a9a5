/*
 * Wraps certificate-store access and CMS (PKCS#7) operations in a COM-visible class that reports
 * results as integer codes instead of exceptions. A caller picks a certificate by serial number,
 * usually from the selection dialog, and then encrypts to it, signs with it, decrypts, verifies
 * signatures or extracts signed content. Each byte-array method returns 0 on success, a small
 * index into the message table for a known failure, or 500 with the exception text stored. Stream
 * overloads read the whole input into a byte array and pass it to the matching byte-array method
 * through a delegate, writing any result back to the output stream. One shared field holds the
 * last failure text, so it is read through UltimoError or CasoError(500) after a nonzero code.
 */
using System;
using System.Security.Cryptography.X509Certificates;
using System.IO;
using System.Security.Cryptography.Pkcs;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;

namespace LorroRa
{
    /// <summary>
    /// ClassInterfaceType.None plus a ComClass interface id equal to the nested interface's Guid
    /// means COM clients bind to that interface and not to a generated class interface.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None), Guid("41BF7BEE-042E-414a-87E2-3EDD0433BE42"), ComClass("41BF7BEE-042E-414a-87E2-3EDD0433BE42", "14A4A39B-20C3-4693-AA63-D7E1809023A3", "3523E540-619D-4983-BF98-D0A03FF82D7F")]
    public class CertificarDoc : CertificarDoc._CertificarDoc
    {
        /// <summary>
        /// Each overload has its own DispId, so late-bound callers can reach the byte-array and
        /// Stream versions separately.
        /// </summary>
        [ComVisible(true), Guid("14A4A39B-20C3-4693-AA63-D7E1809023A3")]
        public interface _CertificarDoc
        {
            [DispId(1)]
            string CasoError(int indice);
            [DispId(2)]
            string UltimoError();
            [DispId(3)]
            int SeleccionarCertificado(ref string SerieCertificado);
            [DispId(4)]
            int ExportarCertificado(ref string rutCertificado);
            [DispId(5)]
            int EncriptarDatos(string numSerieCertificado, byte[] flujoEntrada, ref byte[] flujoSalida);
            [DispId(6)]
            int EncriptarDatos(string numSerieCertificado, System.IO.Stream flujoEntrada, ref System.IO.Stream flujoSalida);
            [DispId(7)]
            int DesEncriptarDatos(byte[] flujoEntrada, ref byte[] flujoSalida);
            [DispId(8)]
            int DesEncriptarDatos(System.IO.Stream flujoEntrada, ref System.IO.Stream flujoSalida);
            [DispId(9)]
            int FirmarDatos(string numSerieCertificado, byte[] flujoEntrada, ref byte[] flujoSalida);
            [DispId(10)]
            int FirmarDatos(string numSerieCertificado, System.IO.Stream flujoEntrada, ref System.IO.Stream flujoSalida);
            [DispId(11)]
            int VerificarFirma(byte[] flujoEntrada, ref bool Correcta);
            [DispId(12)]
            int VerificarFirma(System.IO.Stream flujoEntrada, ref bool Correcta);
            [DispId(13)]
            int ExtraerDatosFirmados(byte[] flujoEntrada, ref byte[] flujoSalida);
            [DispId(14)]
            int ExtraerDatosFirmados(System.IO.Stream flujoEntrada, ref System.IO.Stream flujoSalida);
        }

        /// <summary>
        /// Holds the message of the most recent failure. It is not reset when a call succeeds, so
        /// it is only meaningful after a nonzero return code.
        /// </summary>
        private string szEx;
        /// <summary>
        /// Indexed by return codes 0 to 5. Code 500 has no entry here and means the text is in szEx
        /// instead.
        /// </summary>
        private string[] Excepciones = { "OK", "El almacén de certificados está vacío", "No se ha encontrado el certificado especificado", "No se ha podido verificar la firma", "No se puede exportar el certificado seleccionado", "Cancelado por el usuario" };

        public string CasoError(int indice)
        {
            // 500 is the catch-all code for unexpected exceptions, whose text is stored rather
            // than tabled. Any other index is looked up directly, so only 0 to 5 are valid.
            if (indice == 500)
                return szEx;
            else
                return Excepciones[indice];
        }

        public string UltimoError()
        {
            return szEx;
        }

        /// <summary>
        /// The parameterless X509Store opens the current user's personal store, the same one
        /// BuscarCertificado searches. The serial number returned through the ref argument is what
        /// the other methods expect as numSerieCertificado.
        /// </summary>
        public int SeleccionarCertificado(ref string SerieCertificado)
        {
            X509Store store = null;

            try
            {
                store = new X509Store();
                store.Open(OpenFlags.ReadOnly);

                if (store.Certificates.Count == 0)
                {
                    szEx = Excepciones[1];
                    return 1;
                }

                // If the user cancels, the returned collection is empty and indexing [0] throws.
                // Here that reaches the generic catch and gives 500, whereas ExportarCertificado
                // maps it to code 5.
                X509Certificate2 cert = X509Certificate2UI.SelectFromCollection(store.Certificates, "Certificados", "Seleccione un certificado", X509SelectionFlag.SingleSelection)[0];
                SerieCertificado = cert.SerialNumber;
            }
            catch (Exception ex)
            {
                szEx = ex.Message;
                return 500;
            }
            finally
            {
                store.Close();
            }

            return 0;
        }

        public int ExportarCertificado(ref string rutCertificado)
        {
            X509Store store = null;

            // A path with no drive separator is resolved against the application directory, and
            // the final path reaches the caller through the ref argument.
            if (!(rutCertificado.Contains(":\\") | rutCertificado.Contains(":/")))
            {
                // Relative names such as "certs\a.pfx" or "..\a.pfx" go through Path.Combine. A
                // path starting with a slash, such as "\a.pfx", is concatenated instead, because
                // Path.Combine would return the rooted second argument alone and drop the
                // application directory.
                if (!(rutCertificado.StartsWith("\\") | rutCertificado.StartsWith("/")) | (rutCertificado.StartsWith(".\\") | rutCertificado.StartsWith("./") | rutCertificado.StartsWith("..\\") | rutCertificado.StartsWith("../")))
                    rutCertificado = Path.Combine(My.MyProject.Application.Info.DirectoryPath, rutCertificado);
                else
                    rutCertificado = My.MyProject.Application.Info.DirectoryPath + rutCertificado;
            }

            // When the target directory does not exist, a temporary-folder path is built instead.
            // Path.GetTempFileName creates a zero-byte file, and only its base name is reused with
            // a .pfx extension.
            if(!Directory.Exists(Path.GetDirectoryName(rutCertificado)))
                rutCertificado = Path.Combine(Path.GetTempPath(), Path.GetFileNameWithoutExtension(Path.GetTempFileName()) + ".pfx");

            try
            {
                store = new X509Store(StoreName.My);
                store.Open(OpenFlags.ReadOnly);

                if (store.Certificates.Count == 0)
                {
                    szEx = Excepciones[1];
                    return 1;
                }

                X509Certificate2 cert;
                try
                {
                    // Cancelling the dialog yields an empty collection, so [0] throws
                    // ArgumentOutOfRangeException, which the next catch turns into code 5.
                    cert = X509Certificate2UI.SelectFromCollection(store.Certificates, "Certificados", "Seleccione un certificado", X509SelectionFlag.SingleSelection)[0];
                }
                catch (ArgumentOutOfRangeException)
                {
                    szEx = Excepciones[5];
                    return 5;
                }
                catch (Exception ex)
                {
                    szEx = ex.Message;
                    return 500;
                }

                FileStream flujo = null;

                try
                {
                    // FileMode.Create overwrites any existing file at that path.
                    flujo = new FileStream(rutCertificado, FileMode.Create);
                    // Export as Pfx is done with an empty password, which still protects the file
                    // with a MAC so that it loads back. A certificate with no exportable private
                    // key can make this throw, and that is reported as code 4.
                    byte[] blob = cert.Export(X509ContentType.Pfx, "");
                    flujo.Write(blob, 0, blob.Length);
                }
                catch (Exception)
                {
                    szEx = Excepciones[4];
                    return 4;
                }
                finally
                {
                    // The stream is closed before the reload below, so the file is complete and
                    // not held open when it is read back.
                    if (flujo != null)
                        flujo.Close();
                }

                try
                {
                    // Reloading the written file without a password confirms that the export
                    // round-trips. A failure here is also reported as code 4, and the loaded
                    // object is not used further.
                    X509Certificate2 cert2 = new X509Certificate2(rutCertificado);
                }
                catch (Exception)
                {
                    szEx = Excepciones[4];
                    return 4;
                }
            }
            catch (Exception ex)
            {
                szEx = ex.Message;
                return 500;
            }
            finally
            {
                store.Close();
            }

            return 0;
        }

        /// <summary>
        /// Envelopes the data for one recipient, the certificate found by serial, so only its
        /// public key is needed. The DER output is what DesEncriptarDatos decodes.
        /// </summary>
        public int EncriptarDatos(string numSerieCertificado, Byte[] flujoEntrada, ref Byte[] flujoSalida)
        {
            X509Certificate2 dstCert;
            ContentInfo infoContenidos;
            EnvelopedCms encriptador;

            try
            {
                dstCert = BuscarCertificado(numSerieCertificado);

                if (dstCert == null)
                {
                    szEx = Excepciones[2];
                    return 2;
                }

                infoContenidos = new ContentInfo(flujoEntrada);

                CmsRecipient destinatario = new CmsRecipient(dstCert);
                encriptador = new EnvelopedCms(infoContenidos);

                encriptador.Encrypt(destinatario);
                flujoSalida = encriptador.Encode();

            }
            catch (Exception ex)
            {
                szEx = ex.Message;
                return 500;
            }

            return 0;
        }

        public int EncriptarDatos(string numSerieCertificado, System.IO.Stream flujoEntrada, ref System.IO.Stream flujoSalida)
        {
            bool bCorreccion = false;
            // The method group resolves to the byte-array overload because only that one matches
            // the _TipoConSerie signature.
            return convertirFlujoABytes(flujoEntrada, ref flujoSalida, numSerieCertificado, EncriptarDatos, null, ref bCorreccion); 
        }

        /// <summary>
        /// Succeeds only if the current user's personal store holds the private key matching the
        /// first recipient of the envelope.
        /// </summary>
        public int DesEncriptarDatos(Byte[] flujoEntrada, ref Byte[] flujoSalida)
        {
            EnvelopedCms encriptador;

            try
            {
                encriptador = new EnvelopedCms();
                encriptador.Decode(flujoEntrada);

                // Only the first recipient is tried. Its private key is searched for in the current
                // user's personal store, passed as the extra store, which is closed afterwards.
                using (X509Store store = new X509Store(StoreName.My, StoreLocation.CurrentUser))
                {
                    store.Open(OpenFlags.ReadOnly);
                    encriptador.Decrypt(encriptador.RecipientInfos[0], store.Certificates);
                }
                // After Decrypt, ContentInfo.Content holds the plaintext rather than the encrypted
                // bytes.
                flujoSalida = encriptador.ContentInfo.Content;

            }
            catch (Exception ex)
            {
                szEx = ex.Message;
                return 500;
            }

            return 0;
        }

        public int DesEncriptarDatos(System.IO.Stream flujoEntrada, ref System.IO.Stream flujoSalida)
        {
            bool bCorreccion = false;
            return convertirFlujoABytes(flujoEntrada, ref flujoSalida, null, null, DesEncriptarDatos, ref bCorreccion);
        }

        /// <summary>
        /// The SignedCms(ContentInfo) constructor makes an attached signature, so the encoded
        /// output carries the data itself, which ExtraerDatosFirmados later pulls back out. Signing
        /// needs the certificate's private key.
        /// </summary>
        public int FirmarDatos(string numSerieCertificado, Byte[] flujoEntrada, ref Byte[] flujoSalida)
        {
            X509Certificate2 cert;
            ContentInfo infoContenidos;
            SignedCms firmador;
            CmsSigner firmante;

            try
            {
                cert = BuscarCertificado(numSerieCertificado);

                if (cert == null)
                {
                    szEx = Excepciones[2];
                    return 2;
                }

                infoContenidos = new ContentInfo(flujoEntrada);

                firmador = new SignedCms(infoContenidos);
                firmante = new CmsSigner(cert);

                firmador.ComputeSignature(firmante);

                flujoSalida = firmador.Encode();

            }
            catch (Exception ex)
            {
                szEx = ex.Message;
                return 500;
            }

            return 0;
        }

        public int FirmarDatos(string numSerieCertificado, System.IO.Stream flujoEntrada, ref System.IO.Stream flujoSalida)
        {
            bool bCorreccion = false;
            return convertirFlujoABytes(flujoEntrada, ref flujoSalida, numSerieCertificado, FirmarDatos, null, ref bCorreccion);
        }

        /// <summary>
        /// The return code says only whether verification could run; the verdict goes in Correcta.
        /// Any CryptographicException, whether from malformed input in Decode or a failed check,
        /// gives 0 with Correcta false. Other exceptions give 500 and leave Correcta unchanged.
        /// </summary>
        public int VerificarFirma(Byte[] flujoEntrada, ref Boolean Correcta)
        {
            SignedCms verificador;

            try
            {
                verificador = new SignedCms();
                verificador.Decode(flujoEntrada);
                // Passing false checks the signer certificates as well as the signature, so an
                // untrusted or expired signer certificate also sets Correcta to false.
                verificador.CheckSignature(false);
            }
            catch (System.Security.Cryptography.CryptographicException)
            {
                Correcta = false;
                return 0;
            }
            catch (Exception ex)
            {
                szEx = ex.Message;
                return 500;
            }

            Correcta = true;
            return 0;
        }

        public int VerificarFirma(System.IO.Stream flujoEntrada, ref Boolean Correcta)
        {
            System.IO.Stream flujoSalida = null;
            // Correcta is passed through by reference so that the verdict from the delegate
            // reaches the caller. The dummy output stream is never written, because this path
            // leaves the helper's result array null.
            return convertirFlujoABytes(flujoEntrada, ref flujoSalida, null, null, null, ref Correcta, VerificarFirma); 
        }

        /// <summary>
        /// The content is returned only after the signature checks out. Decode sits outside the
        /// inner try, so malformed input gives 500, while a failed check gives code 3.
        /// </summary>
        public int ExtraerDatosFirmados(Byte[] flujoEntrada, ref Byte[] flujoSalida)
        {
            SignedCms verificador;

            try
            {
                verificador = new SignedCms();
                verificador.Decode(flujoEntrada);
                try
                {
                    verificador.CheckSignature(false);
                }
                catch (System.Security.Cryptography.CryptographicException)
                {
                    szEx = Excepciones[3];
                    return 3;
                }
                flujoSalida = verificador.ContentInfo.Content;

            }
            catch (Exception ex)
            {
                szEx = ex.Message;
                return 500;
            }

            return 0;
        }

        public int ExtraerDatosFirmados(System.IO.Stream flujoEntrada, ref System.IO.Stream flujoSalida)
        {
            bool bCorreccion = false;
            return convertirFlujoABytes(flujoEntrada, ref flujoSalida, null, null, ExtraerDatosFirmados, ref bCorreccion); 
        }

        /// <summary>
        /// Returns null both when nothing matches and when the search throws. In either case the
        /// callers then overwrite szEx with the "not found" message.
        /// </summary>
        private X509Certificate2 BuscarCertificado(string numSerie)
        {
            X509Store store = null;

            try
            {
                store = new X509Store(StoreName.My, StoreLocation.CurrentUser);
                store.Open(OpenFlags.ReadOnly);

                // validOnly is true, so only certificates that pass chain validation are returned.
                // An expired or untrusted certificate is therefore reported as not found (code 2).
                // The serial is matched as the hex string produced by SerialNumber.
                X509Certificate2Collection certCollection = store.Certificates.Find(X509FindType.FindBySerialNumber, numSerie, true);

                if (certCollection.Count > 0)
                    return certCollection[0];
                else
                    return null;
            }
            catch (Exception ex)
            {
                szEx = ex.Message;
                return null;
            }
            finally
            {
                store.Close();
            }
        }

        /// <summary>
        /// These delegates match the three byte-array signatures, which lets one helper serve every
        /// Stream overload.
        /// </summary>
        private delegate int _TipoConSerie(string numSerie, Byte[] Entrada, ref Byte[] Salida);
        private delegate int _TipoSinSerie(Byte[] Entrada, ref Byte[] Salida);
        private delegate int _TipoVerificar(Byte[] Entrada, ref Boolean Salida);

        /// <summary>
        /// Exactly one delegate is expected to be non-null. bCorreccion is touched only on the
        /// funcion3 path.
        /// </summary>
        private int convertirFlujoABytes(System.IO.Stream flujoEntrada, ref System.IO.Stream flujosalida, string numSerie, _TipoConSerie funcion, _TipoSinSerie funcion2, ref Boolean bCorreccion, _TipoVerificar funcion3 = null)
        {
            Byte[] flujo = null;
            Byte[] salida = null;
            byte[] campo = new byte[1];
            int tam = 0;

            try
            {
                // Reads from the stream's current position one byte at a time, growing the array
                // by one each time. For a three-byte stream, tam goes 0, 1, 2 and the sizes go 1,
                // 2, 3. An empty stream leaves flujo null, and it is passed on as null.
                while (flujoEntrada.Read(campo, 0, 1) != 0)
                {
                    if (flujo != null)
                        tam = tam + 1;
                    else
                        tam = 0;
                    Array.Resize(ref flujo, tam + 1);

                    flujo[tam] = campo[0];
                }

                int retorno;

                // The delegates are tried in a fixed order: first the one that takes a serial,
                // then the one without, then the verifier.
                if (funcion != null)
                    retorno = funcion(numSerie, flujo, ref salida);
                else if(funcion2 != null)
                    retorno = funcion2(flujo, ref salida);
                else
                    retorno = funcion3(flujo, ref bCorreccion);

                // A positive code is passed straight back, and nothing is written to the output
                // stream.
                if (retorno > 0)
                    return retorno;

                // The result is written at the output stream's current position, and the stream is
                // neither rewound nor closed.
                if (salida != null)
                    flujosalida.Write(salida, 0, salida.Length);
            }
            catch(Exception ex)
            {
                szEx = ex.Message;
                return 500;
            }

            return 0;
        }
    }
}
