using System;
using System.IO;
using System.Security.Cryptography.Pkcs;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using Xunit;

namespace LorroRa.Tests
{
    public class CertificarDocTests : IClassFixture<AlmacenPropio>
    {
        // What Mono's X509Certificate2UI.SelectFromCollection throws.
        const string NoImplementado = "The method or operation is not implemented.";
        static readonly byte[] Datos = Encoding.UTF8.GetBytes("contenido de prueba");
        readonly CertificarDoc doc = new CertificarDoc();
        readonly X509Certificate2 cert;

        public CertificarDocTests(AlmacenPropio almacen)
        {
            cert = almacen.Cert;
        }

        byte[] Firmado()
        {
            byte[] firmado = null;
            Assert.Equal(0, doc.FirmarDatos(cert.SerialNumber, Datos, ref firmado));
            return firmado;
        }

        static byte[] Bytes(Stream flujo)
        {
            return ((MemoryStream)flujo).ToArray();
        }

        [Fact]
        public void SeleccionarCertificado_Da1ConElAlmacenVacioY500AlMostrarLaLista()
        {
            // Mono's X509Store() opens the store "MY", not "My" where the fixture put the certificate.
            string elegido = null;
            Assert.Equal(1, doc.SeleccionarCertificado(ref elegido));
            Assert.Equal("El almacén de certificados está vacío", doc.CasoError(1));

            using (var store = new X509Store("MY"))
            {
                store.Open(OpenFlags.ReadWrite);
                store.Add(cert);
            }
            Assert.Equal(500, doc.SeleccionarCertificado(ref elegido));
            Assert.Equal(NoImplementado, doc.CasoError(500));
            Assert.Null(elegido);
        }

        [Fact]
        public void ExportarCertificado_ResuelveLaRutaYDa500AlMostrarLaLista()
        {
            string ruta = "exportado.pfx";
            Assert.Equal(500, doc.ExportarCertificado(ref ruta));
            Assert.Equal(NoImplementado, doc.CasoError(500));
            Assert.Equal(Path.Combine(Path.GetDirectoryName(typeof(CertificarDoc).Assembly.Location), "exportado.pfx"), ruta);
            Assert.False(File.Exists(ruta));
        }

        [Fact]
        public void EncriptarDatos_CifraParaElCertificado()
        {
            byte[] cifrado = null;
            Assert.Equal(0, doc.EncriptarDatos(cert.SerialNumber, Datos, ref cifrado));

            var sobre = new EnvelopedCms();
            sobre.Decode(cifrado);
            sobre.Decrypt(new X509Certificate2Collection(cert));
            Assert.Equal(Datos, sobre.ContentInfo.Content);
        }

        [Fact]
        public void DesEncriptarDatos_Da500PorqueMonoNoHallaElDestinatarioEnElAlmacen()
        {
            // Mono's EnvelopedCms.Decrypt(RecipientInfo) takes the certificates of My from a store
            // it has already closed, and closing empties that list.
            byte[] cifrado = null, claro = null;
            Assert.Equal(0, doc.EncriptarDatos(cert.SerialNumber, Datos, ref cifrado));
            Assert.Equal(500, doc.DesEncriptarDatos(cifrado, ref claro));
            Assert.Equal("The enveloped-data message does not contain the specified recipient.", doc.CasoError(500));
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
            Assert.Equal(500, doc.DesEncriptarDatos(new MemoryStream(Bytes(cifrado)), ref claro));
            Assert.Equal(0, claro.Length);
        }

        [Fact]
        public void SerieDesconocida_Da2()
        {
            byte[] salida = null;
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
            firmado[firmado.Length - 1] ^= 1;
            bool correcta = true;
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
            string esperado = Assert.ThrowsAny<Exception>(() => new SignedCms().Decode(null)).Message;
            Assert.Equal(500, doc.ExtraerDatosFirmados(null, ref datos));
            Assert.Equal(esperado, doc.CasoError(500));
            Assert.Equal(esperado, doc.UltimoError());
            Assert.Throws<IndexOutOfRangeException>(() => doc.CasoError(6));
        }
    }
}
