// Facade with the old iTextSharp 4.x names that RalraNix calls (stamping, encrypting and
// signing in iTextSharp.text.pdf), handing on to iTextSharp.LGPLv2.Core. Written here, not the
// original library. RalraNix passes BouncyCastle 1.x keys and certificates (Portable.BouncyCastle);
// the port takes BouncyCastle 2.x ones, so they are carried across by their encoded bytes.
extern alias port;
extern alias bc2;
using System;
using System.Collections;
using System.IO;
using P = port::iTextSharp.text.pdf;
using X509Bc2 = bc2::Org.BouncyCastle.X509;

namespace iTextSharp.text.pdf
{
    internal static class Carry
    {
        internal static X509Bc2.X509Certificate Cert(Org.BouncyCastle.X509.X509Certificate c)
            => new X509Bc2.X509CertificateParser().ReadCertificate(c.GetEncoded());

        internal static X509Bc2.X509Certificate[] Chain(Org.BouncyCastle.X509.X509Certificate[] chain)
            => chain == null ? null : Array.ConvertAll(chain, Cert);

        internal static bc2::Org.BouncyCastle.Crypto.ICipherParameters Key(Org.BouncyCastle.Crypto.ICipherParameters key)
            => key == null ? null : bc2::Org.BouncyCastle.Security.PrivateKeyFactory.CreateKey(
                Org.BouncyCastle.Pkcs.PrivateKeyInfoFactory.CreatePrivateKeyInfo((Org.BouncyCastle.Crypto.AsymmetricKeyParameter)key).GetEncoded());

        internal static object[] Crls(object[] crls)
            => crls == null ? null : Array.ConvertAll(crls, c => (object)new X509Bc2.X509CrlParser().ReadCrl(((Org.BouncyCastle.X509.X509Crl)c).GetEncoded()));

        // Hashtable of the old API -> the port's string dictionary.
        internal static port::System.util.NullValueDictionary<string, string> Strings(Hashtable h)
        {
            if (h == null) return null;
            var d = new port::System.util.NullValueDictionary<string, string>();
            foreach (DictionaryEntry e in h) d[e.Key.ToString()] = e.Value?.ToString();
            return d;
        }
    }

    public class PdfStamper
    {
        internal readonly P.PdfStamper S;
        private readonly PdfReader reader;
        private PdfSignatureAppearance sap;
        // The output, closed with the stamper as the old API did (the port leaves it open).
        internal readonly Stream Salida;

        private PdfStamper(P.PdfStamper s, PdfReader r, Stream os) { S = s; reader = r; Salida = os; }
        public PdfStamper(PdfReader reader, Stream os) : this(new P.PdfStamper(reader.R, os), reader, os) { }

        public static PdfStamper CreateSignature(PdfReader reader, Stream os, char pdfVersion, string tempFile, bool append)
            => new PdfStamper(P.PdfStamper.CreateSignature(reader.R, os, pdfVersion, tempFile, append), reader, os);

        public Hashtable MoreInfo { set => S.MoreInfo = Carry.Strings(value); }
        public byte[] XmpMetadata { set => S.XmpMetadata = value; }
        public void SetEncryption(byte[] userPassword, byte[] ownerPassword, int permissions, int encryptionType)
            => S.SetEncryption(userPassword, ownerPassword, permissions, encryptionType);
        public PdfSignatureAppearance SignatureAppearance
            => sap ?? (sap = S.SignatureAppearance == null ? null : new PdfSignatureAppearance(S.SignatureAppearance, this));
        public PdfReader Reader => reader;
        /// <summary>
        /// Each read wraps the port's writer anew, so unlike the old API's Writer it never gives
        /// back the same object twice.
        /// </summary>
        public PdfWriter Writer => new PdfWriter(S.Writer);
        public PdfContentByte GetOverContent(int pageNum) => new PdfContentByte(S.GetOverContent(pageNum));
        public void Close() { S.Close(); Salida.Close(); }
    }

    public class PdfSignatureAppearance
    {
        public static readonly PdfName WINCER_SIGNED = new PdfName(P.PdfSignatureAppearance.WincerSigned);

        private readonly P.PdfSignatureAppearance A;
        private readonly PdfStamper stamper;
        internal PdfSignatureAppearance(P.PdfSignatureAppearance a, PdfStamper s) { A = a; stamper = s; }

        public PdfStamper Stamper => stamper;

        public void SetCrypto(Org.BouncyCastle.Crypto.ICipherParameters privKey, Org.BouncyCastle.X509.X509Certificate[] certChain, object[] crlList, PdfName filter)
            => A.SetCrypto(Carry.Key(privKey), Carry.Chain(certChain), Carry.Crls(crlList), filter?.N);

        public string Reason { get => A.Reason; set => A.Reason = value; }
        public string Location { get => A.Location; set => A.Location = value; }
        /// <summary>
        /// Read-only here, while the old API's SignDate can also be set.
        /// </summary>
        public DateTime SignDate => A.SignDate;
        public string SignatureCreator { set => A.SignatureCreator = value; }
        public bool Acro6Layers { set => A.Acro6Layers = value; }
        public string Layer2Text { get => A.Layer2Text; set => A.Layer2Text = value; }
        public Font Layer2Font { set => A.Layer2Font = value?.F; }
        public PdfDictionary CryptoDictionary { set => A.CryptoDictionary = value?.Dict; }

        public void SetVisibleSignature(Rectangle pageRect, int page, string fieldName) => A.SetVisibleSignature(pageRect.R, page, fieldName);
        public PdfTemplate GetLayer(int layer) => new PdfTemplate(A.GetLayer(layer));
        public static float FitText(Font font, string text, Rectangle rect, float maxFontSize, int runDirection)
            => P.PdfSignatureAppearance.FitText(font.F, text, rect.R, maxFontSize, runDirection);

        // exclusionSizes: PdfName -> reserved size, as the old API took it.
        public void PreClose(Hashtable exclusionSizes)
        {
            var d = new port::System.util.NullValueDictionary<P.PdfName, int>();
            // Keys must be this facade's PdfName, or the cast throws InvalidCastException. Values
            // go through Convert.ToInt32, so besides the int the old API took, any convertible
            // value such as a long or a numeric string is accepted.
            foreach (DictionaryEntry e in exclusionSizes) d[((PdfName)e.Key).N] = Convert.ToInt32(e.Value);
            A.PreClose(d);
        }
        public Stream RangeStream => A.RangeStream;
        public void Close(PdfDictionary update) { A.Close(update.Dict); stamper.Salida.Close(); }
    }

    public static class PdfPKCS7
    {
        public static X509Name GetSubjectFields(Org.BouncyCastle.X509.X509Certificate cert)
            => new X509Name(P.PdfPkcs7.GetSubjectFields(Carry.Cert(cert)));

        public class X509Name
        {
            private readonly P.PdfPkcs7.X509Name n;
            internal X509Name(P.PdfPkcs7.X509Name name) { n = name; }
            public string GetField(string name) => n.GetField(name);
        }
    }
}
