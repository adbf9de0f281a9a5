using System;
using System.IO;

namespace LorroRa.Example
{
    /// <summary>
    /// Plays the caller: signs, verifies, extracts, encrypts and decrypts the bytes of a file with
    /// the certificate of the given serial number from the user's store, or of the one chosen in the
    /// selection dialog when no serial number is given, printing each status code.
    /// </summary>
    class Program
    {
        static CertificarDoc doc = new CertificarDoc();

        static void Mostrar(string paso, int codigo, byte[] salida)
        {
            Console.WriteLine(paso + ": " + codigo + " (" + doc.CasoError(codigo) + ")" + (salida != null ? ", " + salida.Length + " bytes" : ""));
        }

        static int Main(string[] args)
        {
            if (args.Length != 1 && args.Length != 2)
            {
                Console.WriteLine("Uso: LorroRa.Example.exe <archivo> [<número de serie del certificado>]");
                return 1;
            }

            // With no serial number, the certificate is chosen in SeleccionarCertificado's dialog.
            string serie = args.Length == 2 ? args[1] : null;
            if (serie == null)
            {
                int codigo = doc.SeleccionarCertificado(ref serie);
                Console.WriteLine("SeleccionarCertificado: " + codigo + " (" + doc.CasoError(codigo) + "), serie " + serie);
            }

            byte[] datos = File.ReadAllBytes(args[0]), firmado = null, extraido = null, cifrado = null, descifrado = null;
            bool correcta = false;

            Mostrar("FirmarDatos", doc.FirmarDatos(serie, datos, ref firmado), firmado);
            Mostrar("VerificarFirma", doc.VerificarFirma(firmado, ref correcta), null);
            Console.WriteLine("  Correcta: " + correcta);
            Mostrar("ExtraerDatosFirmados", doc.ExtraerDatosFirmados(firmado, ref extraido), extraido);
            Mostrar("EncriptarDatos", doc.EncriptarDatos(serie, datos, ref cifrado), cifrado);
            Mostrar("DesEncriptarDatos", doc.DesEncriptarDatos(cifrado, ref descifrado), descifrado);
            return 0;
        }
    }
}
