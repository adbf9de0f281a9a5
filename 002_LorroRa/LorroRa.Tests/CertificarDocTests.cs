/*
 * Tests CertificarDoc's status codes, error texts and outputs against the certificate in the
 * shared AlmacenPropio store. Each test calls a CertificarDoc method, checks the returned code (0
 * for success, otherwise a code whose text CasoError gives), and then checks the bytes or flags
 * handed back through the ref parameter. Signing, verifying, extracting, encrypting and decrypting
 * are checked as round trips over the same Datos. The selection and export tests need a user to
 * press a button in a modal dialog, so Responder schedules that press before the call that opens
 * the dialog.
 */
using System;
using System.IO;
using System.Security.Cryptography.Pkcs;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Windows.Forms;
using Xunit;

namespace LorroRa.Tests
{
    /// <summary>
    /// xUnit builds one AlmacenPropio for the whole class, so every test here sees the same store,
    /// the same certificate and the same environment variable.
    /// </summary>
    public class CertificarDocTests : IClassFixture<AlmacenPropio>
    {
        static readonly byte[] Datos = Encoding.UTF8.GetBytes("contenido de prueba");
        /// <summary>
        /// xUnit makes a new instance of the class for each test, so any error that one test leaves
        /// stored in doc never reaches the next test.
        /// </summary>
        readonly CertificarDoc doc = new CertificarDoc();
        readonly AlmacenPropio almacen;
        readonly X509Certificate2 cert;

        public CertificarDocTests(AlmacenPropio almacen)
        {
            this.almacen = almacen;
            cert = almacen.Cert;
        }

        /// <summary>
        /// The assertion makes a signing failure fail the calling test here, before its own checks
        /// run on a null result.
        /// </summary>
        byte[] Firmado()
        {
            byte[] firmado = null;
            Assert.Equal(0, doc.FirmarDatos(cert.SerialNumber, Datos, ref firmado));
            return firmado;
        }

        /// <summary>
        /// This assumes CertificarDoc hands back a MemoryStream; any other stream type makes the
        /// cast throw.
        /// </summary>
        static byte[] Bytes(Stream flujo)
        {
            return ((MemoryStream)flujo).ToArray();
        }

        /// <summary>Presses the selection dialog's Aceptar or Cancelar from inside its modal loop.</summary>
        static void Responder(bool aceptar)
        {
            // A WinForms timer ticks only while a message loop runs, so this one fires from inside
            // the dialog's ShowDialog. Stopping it on the first tick makes sure the button is
            // pressed only once.
            var reloj = new Timer { Interval = 100 };
            reloj.Tick += (s, e) =>
            {
                reloj.Stop();
                // The dialog is taken to be the only open form.
                Form dialogo = Application.OpenForms[0];
                (aceptar ? dialogo.AcceptButton : dialogo.CancelButton).PerformClick();
            };
            reloj.Start();
        }

        [Fact]
        public void SeleccionarCertificado_Da1ConElAlmacenVacioYLaSerieElegida()
        {
            string elegido = null;
            // Before EnlazarMY, the "MY" store that CertificarDoc opens is still empty.
            Assert.Equal(1, doc.SeleccionarCertificado(ref elegido));
            Assert.Equal("El almacén de certificados está vacío", doc.CasoError(1));

            almacen.EnlazarMY();
            Responder(true);
            Assert.Equal(0, doc.SeleccionarCertificado(ref elegido));
            Assert.Equal(cert.SerialNumber, elegido);
            // Cancelar gives an empty collection, which has no [0].
            Responder(false);
            // A failed selection leaves elegido as it was, so it still holds the serial number
            // from the accepted call.
            Assert.Equal(500, doc.SeleccionarCertificado(ref elegido));
            Assert.Equal(cert.SerialNumber, elegido);
        }

        [Fact]
        public void ExportarCertificado_EscribeElPfxConSuClaveYCancelarDa5()
        {
            string ruta = "exportado.pfx";
            Responder(true);
            Assert.Equal(0, doc.ExportarCertificado(ref ruta));
            // A relative path comes back resolved against the folder of the CertificarDoc
            // assembly.
            Assert.Equal(Path.Combine(Path.GetDirectoryName(typeof(CertificarDoc).Assembly.Location), "exportado.pfx"), ruta);
            var exportado = new X509Certificate2(ruta);
            File.Delete(ruta);
            Assert.Equal(cert.Thumbprint, exportado.Thumbprint);
            Assert.True(exportado.HasPrivateKey);

            Responder(false);
            // The file was deleted above, so after a cancel it must still be absent.
            Assert.Equal(5, doc.ExportarCertificado(ref ruta));
            Assert.Equal("Cancelado por el usuario", doc.CasoError(5));
            Assert.False(File.Exists(ruta));
        }

        [Fact]
        public void EncriptarDatos_DesEncriptarDatosDevuelveLosDatos()
        {
            byte[] cifrado = null, claro = null;
            Assert.Equal(0, doc.EncriptarDatos(cert.SerialNumber, Datos, ref cifrado));
            Assert.Equal(0, doc.DesEncriptarDatos(cifrado, ref claro));
            Assert.Equal(Datos, claro);
        }

        [Fact]
        public void DesEncriptarDatos_ParaUnCertificadoFueraDelAlmacenDa500()
        {
            var sobre = new EnvelopedCms(new ContentInfo(Datos));
            // Ajeno is not in the store, so the store has no private key that can open this
            // envelope.
            sobre.Encrypt(new CmsRecipient(almacen.Ajeno));
            byte[] claro = null;
            Assert.Equal(500, doc.DesEncriptarDatos(sobre.Encode(), ref claro));
            Assert.Null(claro);
        }

        [Fact]
        public void FirmarDatos_FirmaConElCertificadoYLlevaLosDatos()
        {
            var firma = new SignedCms();
            firma.Decode(Firmado());
            Assert.Equal(cert.Thumbprint, firma.SignerInfos[0].Certificate.Thumbprint);
            Assert.Equal(Datos, firma.ContentInfo.Content);
        }

        [Fact]
        public void VerificarFirma_DaCorrectaUnaFirmaValida()
        {
            bool correcta = false;
            Assert.Equal(0, doc.VerificarFirma(Firmado(), ref correcta));
            Assert.True(correcta);
        }

        [Fact]
        public void ExtraerDatosFirmados_DevuelveLosDatos()
        {
            byte[] datos = null;
            Assert.Equal(0, doc.ExtraerDatosFirmados(Firmado(), ref datos));
            Assert.Equal(Datos, datos);
        }

        [Fact]
        public void LosFlujos_DanLoMismoQueLosBytes()
        {
            Stream firmado = new MemoryStream(), extraido = new MemoryStream(), cifrado = new MemoryStream(), claro = new MemoryStream();
            bool correcta = false;
            Assert.Equal(0, doc.FirmarDatos(cert.SerialNumber, new MemoryStream(Datos), ref firmado));
            Assert.Equal(0, doc.VerificarFirma(new MemoryStream(Bytes(firmado)), ref correcta));
            Assert.True(correcta);
            Assert.Equal(0, doc.ExtraerDatosFirmados(new MemoryStream(Bytes(firmado)), ref extraido));
            Assert.Equal(Datos, Bytes(extraido));
            Assert.Equal(0, doc.EncriptarDatos(cert.SerialNumber, new MemoryStream(Datos), ref cifrado));
            Assert.Equal(0, doc.DesEncriptarDatos(new MemoryStream(Bytes(cifrado)), ref claro));
            Assert.Equal(Datos, Bytes(claro));
        }

        [Fact]
        public void SerieDesconocida_Da2()
        {
            byte[] salida = null;
            // An unknown serial number gives code 2 for both signing and encrypting, and the
            // output is left null.
            Assert.Equal(2, doc.FirmarDatos("0BADC0DE", Datos, ref salida));
            Assert.Equal(2, doc.EncriptarDatos("0BADC0DE", Datos, ref salida));
            Assert.Equal("No se ha encontrado el certificado especificado", doc.CasoError(2));
            Assert.Null(salida);
        }

        [Fact]
        public void FirmaAlterada_NoEsCorrectaYNoSeExtrae()
        {
            // The last byte belongs to the signature value.
            byte[] firmado = Firmado(), datos = null;
            // Flipping the lowest bit of that byte breaks the signature while the message can
            // still be parsed.
            firmado[firmado.Length - 1] ^= 1;
            bool correcta = true;
            // Verification still returns code 0, because the call ran; the bad signature is
            // reported only through correcta.
            Assert.Equal(0, doc.VerificarFirma(firmado, ref correcta));
            Assert.False(correcta);
            Assert.Equal(3, doc.ExtraerDatosFirmados(firmado, ref datos));
            Assert.Equal("No se ha podido verificar la firma", doc.CasoError(3));
            Assert.Null(datos);
        }

        [Fact]
        public void CasoError_500DaElMensajeGuardadoYFueraDeRangoLanza()
        {
            byte[] datos = null;
            // Decoding null in the same way as CertificarDoc's failing call gives the exception
            // text that code 500 is expected to store.
            string esperado = Assert.ThrowsAny<Exception>(() => new SignedCms().Decode(null)).Message;
            Assert.Equal(500, doc.ExtraerDatosFirmados(null, ref datos));
            Assert.Equal(esperado, doc.CasoError(500));
            Assert.Equal(esperado, doc.UltimoError());
            // Code 6 is past the known codes, so CasoError throws instead of returning a text.
            Assert.Throws<IndexOutOfRangeException>(() => doc.CasoError(6));
        }
    }
}
