// Stand-in for an outside time-stamp authority (RFC 3161), for runs and tests here; not a real TSA.
// Usage: mono TsaServer.exe PORT [USER PASSWORD]
// Listens on http://127.0.0.1:PORT/ and answers POSTed time-stamp requests (application/timestamp-query)
// with a token signed by a self-signed RSA certificate made in memory at start-up. A request it cannot
// parse gets HTTP 400, another path 404; with USER and PASSWORD, a request without that basic auth gets 401.
using System;
using System.IO;
using System.Net;
using System.Text;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Tsp;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.X509.Store;

static class Program
{
    static int Main(string[] args)
    {
        if (args.Length != 1 && args.Length != 3)
        {
            Console.Error.WriteLine("usage: TsaServer.exe PORT [USER PASSWORD]");
            return 2;
        }
        int port = int.Parse(args[0]);
        string expectedAuth = args.Length == 3
            ? "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(args[1] + ":" + args[2]))
            : null;

        var random = new SecureRandom();
        var keyGen = new RsaKeyPairGenerator();
        keyGen.Init(new KeyGenerationParameters(random, 2048));
        AsymmetricCipherKeyPair keys = keyGen.GenerateKeyPair();

        var name = new X509Name("CN=Test TSA (stand-in),O=Security tests");
        var certGen = new X509V3CertificateGenerator();
        certGen.SetSerialNumber(BigInteger.One);
        certGen.SetIssuerDN(name);
        certGen.SetSubjectDN(name);
        certGen.SetNotBefore(DateTime.UtcNow.AddDays(-1));
        certGen.SetNotAfter(DateTime.UtcNow.AddYears(1));
        certGen.SetPublicKey(keys.Public);
        certGen.AddExtension(X509Extensions.ExtendedKeyUsage, true, new ExtendedKeyUsage(KeyPurposeID.IdKPTimeStamping));
        X509Certificate cert = certGen.Generate(new Asn1SignatureFactory("SHA256WithRSA", keys.Private, random));

        // 2.999 is the "example" arc of X.660: a policy that belongs to no one.
        var tokenGen = new TimeStampTokenGenerator(keys.Private, cert, TspAlgorithms.Sha256, "2.999.1");
        tokenGen.SetCertificates(X509StoreFactory.Create("Certificate/Collection",
            new X509CollectionStoreParameters(new[] { cert })));

        var listener = new HttpListener();
        string prefix = "http://127.0.0.1:" + port + "/";
        listener.Prefixes.Add(prefix);
        listener.Start();
        Console.CancelKeyPress += (s, e) => { listener.Stop(); Environment.Exit(0); };
        Console.WriteLine("listening on " + prefix);
        Console.Out.Flush();

        long serial = 0;
        while (true)
        {
            HttpListenerContext ctx = listener.GetContext();
            HttpListenerResponse res = ctx.Response;
            try
            {
                if (ctx.Request.Url.AbsolutePath != "/") { res.StatusCode = 404; continue; }
                if (ctx.Request.HttpMethod != "POST") { res.StatusCode = 405; continue; }
                if (expectedAuth != null && ctx.Request.Headers["Authorization"] != expectedAuth)
                {
                    res.StatusCode = 401;
                    res.AddHeader("WWW-Authenticate", "Basic realm=\"tsa\"");
                    continue;
                }
                byte[] body;
                using (var ms = new MemoryStream())
                {
                    ctx.Request.InputStream.CopyTo(ms);
                    body = ms.ToArray();
                }
                TimeStampRequest request;
                try { request = new TimeStampRequest(body); }
                catch (Exception) { res.StatusCode = 400; continue; }

                // An unknown algorithm or a bad imprint comes back as a rejection response. A new
                // response generator each time: BouncyCastle 1.x's keeps adding to its status strings.
                var responseGen = new TimeStampResponseGenerator(tokenGen, TspAlgorithms.Allowed);
                TimeStampResponse response = responseGen.Generate(request, BigInteger.ValueOf(++serial), DateTime.UtcNow);
                byte[] reply = response.GetEncoded();
                res.ContentType = "application/timestamp-reply";
                res.ContentLength64 = reply.Length;
                res.OutputStream.Write(reply, 0, reply.Length);
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine(ex.Message);
                try { res.StatusCode = 500; } catch (Exception) { }
            }
            finally
            {
                try { res.Close(); } catch (Exception) { }
            }
        }
    }
}
