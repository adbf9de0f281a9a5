using System;
using System.Diagnostics;
using System.IO;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace LorroRa.Tests
{
    /// <summary>
    /// A Mono user store of the tests' own, in a temp folder, holding one fresh self-signed
    /// certificate with its private key, trusted as a root so that the chain checks pass.
    /// </summary>
    public class AlmacenPropio : IDisposable
    {
        public readonly string Carpeta = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        public readonly X509Certificate2 Cert;
        /// <summary>Another self-signed certificate, neither in the store nor trusted.</summary>
        public readonly X509Certificate2 Ajeno;

        public AlmacenPropio()
        {
            Directory.CreateDirectory(Carpeta);
            // Mono fixes the user store's folder on its first use, so it must point here before.
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Carpeta);
            // Mono's key store cannot load an RSA key one of whose private parts starts with a zero
            // byte ("Incomplete private key - missing CRT."), so such a key is made again.
            do
                Ejecutar("openssl req -x509 -newkey rsa:2048 -nodes -days 2 -subj /CN=Prueba -keyout k.pem -out c.pem && " +
                    "openssl pkcs12 -export -legacy -in c.pem -inkey k.pem -out c.pfx -passout pass:clave");
            while (!ClaveValida());
            Ejecutar("openssl x509 -in c.pem -outform DER -out c.cer && certmgr -add -c My c.cer && " +
                "certmgr -importKey -c -p clave My c.pfx && cert-sync --user c.pem");
            Cert = new X509Certificate2(Path.Combine(Carpeta, "c.pfx"), "clave");
            Ejecutar("openssl req -x509 -newkey rsa:2048 -nodes -days 2 -subj /CN=Ajeno -keyout a.pem -outform DER -out a.cer");
            Ajeno = new X509Certificate2(Path.Combine(Carpeta, "a.cer"));
        }

        /// <summary>
        /// Mono's new X509Store() opens the store "MY", another folder than My: link them, as the
        /// README says.
        /// </summary>
        public void EnlazarMY()
        {
            Ejecutar("rm -rf .mono/certs/MY && ln -s My .mono/certs/MY");
        }

        bool ClaveValida()
        {
            var pfx = new X509Certificate2(Path.Combine(Carpeta, "c.pfx"), "clave", X509KeyStorageFlags.Exportable);
            RSAParameters clave = ((RSA)pfx.PrivateKey).ExportParameters(true);
            return Array.TrueForAll(new[] { clave.D, clave.DP, clave.DQ, clave.InverseQ }, parte => parte[0] != 0);
        }

        void Ejecutar(string ordenes)
        {
            var inicio = new ProcessStartInfo("sh", "-c \"(" + ordenes + ") > log 2>&1\"");
            inicio.WorkingDirectory = Carpeta;
            inicio.UseShellExecute = false;
            inicio.EnvironmentVariables["XDG_CONFIG_HOME"] = Carpeta;
            using (Process p = Process.Start(inicio))
            {
                p.WaitForExit();
                if (p.ExitCode != 0)
                    throw new Exception(File.ReadAllText(Path.Combine(Carpeta, "log")));
            }
        }

        public void Dispose()
        {
            Directory.Delete(Carpeta, true);
        }
    }
}
