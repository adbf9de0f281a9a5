// Facade with the old iTextSharp 4.x names that RalraNix calls (reading, writing and drawing in
// iTextSharp.text.pdf), handing on to iTextSharp.LGPLv2.Core. Written here, not the original
// library. Old shapes kept where RalraNix relies on them: Hashtable for Info, ArrayList for
// signature names and bookmarks.
extern alias port;
using System.Collections;
using System.IO;
using System.Linq;
using P = port::iTextSharp.text.pdf;
using NVD = port::System.util.INullValueDictionary<string, object>;

namespace iTextSharp.text.pdf
{
    public class RandomAccessFileOrArray
    {
        internal readonly P.RandomAccessFileOrArray Raf;
        public RandomAccessFileOrArray(string filename) { Raf = new P.RandomAccessFileOrArray(filename); }
    }

    public class PdfReader
    {
        internal readonly P.PdfReader R;
        public PdfReader(string filename) { R = new P.PdfReader(filename); }
        public PdfReader(string filename, byte[] ownerPassword) { R = new P.PdfReader(filename, ownerPassword); }
        public PdfReader(byte[] pdfIn) { R = new P.PdfReader(pdfIn); }
        public PdfReader(byte[] pdfIn, byte[] ownerPassword) { R = new P.PdfReader(pdfIn, ownerPassword); }
        // Like the old reader, the whole stream is read.
        public PdfReader(Stream isp) { R = new P.PdfReader(isp, true); }
        public PdfReader(Stream isp, byte[] ownerPassword) { R = new P.PdfReader(isp, ownerPassword, true); }
        public PdfReader(RandomAccessFileOrArray raf, byte[] ownerPassword) { R = new P.PdfReader(raf.Raf, ownerPassword); }

        public Hashtable Info => new Hashtable((IDictionary)R.Info);
        public byte[] Metadata => R.Metadata;
        public int NumberOfPages => R.NumberOfPages;
        public int XrefSize => R.XrefSize;
        /// <summary>
        /// Each read builds a new wrapper, so two reads never give the same object, whereas the old
        /// API hands back the reader's one catalog dictionary; compare contents, not references.
        /// </summary>
        public PdfDictionary Catalog => new PdfDictionary(R.Catalog);
        public AcroFields AcroFields { get { var a = R.AcroFields; return a == null ? null : new AcroFields(a); } }
        public int GetPageRotation(int index) => R.GetPageRotation(index);
        public Rectangle GetPageSizeWithRotation(int index) => new Rectangle(R.GetPageSizeWithRotation(index));
        public PdfObject GetPdfObject(int idx) => PdfObject.Wrap(R.GetPdfObject(idx));
        public static byte[] GetStreamBytesRaw(PRStream stream) => P.PdfReader.GetStreamBytesRaw((P.PrStream)stream.Obj);
        public void Close() => R.Close();
    }

    public class AcroFields
    {
        private readonly P.AcroFields af;
        internal AcroFields(P.AcroFields a) { af = a; }
        public ArrayList GetSignatureNames() => new ArrayList(af.GetSignatureNames().ToList());
    }

    public static class SimpleBookmark
    {
        // The port's bookmark maps travel opaquely inside the ArrayList, back to PdfSmartCopy.Outlines.
        public static ArrayList GetBookmark(PdfReader reader)
        {
            var list = P.SimpleBookmark.GetBookmark(reader.R);
            return list == null ? null : new ArrayList(list.ToList());
        }
    }

    public class PdfWriter
    {
        public const int ALLOW_PRINTING = P.PdfWriter.ALLOW_PRINTING;
        public const int ENCRYPTION_AES_128 = P.PdfWriter.ENCRYPTION_AES_128;
        public const int PDFA1B = P.PdfWriter.PDFA1B;
        public const int RUN_DIRECTION_NO_BIDI = P.PdfWriter.RUN_DIRECTION_NO_BIDI;
        public static readonly PdfName PDF_VERSION_1_6 = new PdfName(P.PdfWriter.PdfVersion16);

        internal readonly P.PdfWriter W;
        internal PdfWriter(P.PdfWriter w) { W = w; }
        public static PdfWriter GetInstance(Document document, Stream os) { document.Salida = os; return new PdfWriter(P.PdfWriter.GetInstance(document.D, os)); }

        public void SetPdfVersion(PdfName version) => W.SetPdfVersion(version.N);
        /// <summary>
        /// Set-only here; the old API's PDFXConformance can also be read.
        /// </summary>
        public int PDFXConformance { set => W.PdfxConformance = value; }
        public PdfDictionary Info => new PdfDictionary(W.Info);
        public PdfDictionary ExtraCatalog => new PdfDictionary(W.ExtraCatalog);
        public PdfContentByte DirectContent => new PdfContentByte(W.DirectContent);
        public byte[] XmpMetadata { set => W.XmpMetadata = value; }
        public void CreateXmpMetadata() => W.CreateXmpMetadata();
        public PdfIndirectObject AddToBody(PdfObject obj) => new PdfIndirectObject(W.AddToBody(obj.Obj));
        public PdfImportedPage GetImportedPage(PdfReader reader, int pageNumber) => new PdfImportedPage(W.GetImportedPage(reader.R, pageNumber));
        public void Close() => W.Close();
    }

    public class PdfSmartCopy : PdfWriter
    {
        private P.PdfCopy Copy => (P.PdfCopy)W;
        public PdfSmartCopy(Document document, Stream os) : base(new P.PdfSmartCopy(document.D, os)) { document.Salida = os; }
        public void AddPage(PdfImportedPage iPage) => Copy.AddPage(iPage.Page);
        public void FreeReader(PdfReader reader) => Copy.FreeReader(reader.R);
        /// <summary>
        /// Only lists that SimpleBookmark.GetBookmark returns here can be set back. An ArrayList of
        /// Hashtables, which the old API took as bookmarks, makes Cast throw InvalidCastException.
        /// A null value is passed on as null.
        /// </summary>
        public ArrayList Outlines { set => W.Outlines = value?.Cast<NVD>().ToList(); }
    }

    public class PdfContentByte
    {
        internal readonly P.PdfContentByte C;
        internal PdfContentByte(P.PdfContentByte c) { C = c; }
        public void AddImage(Image image) => C.AddImage(image.I);
        public void AddImage(Image image, bool inlineImage) => C.AddImage(image.I, inlineImage);
        public void AddTemplate(PdfTemplate template, float a, float b, float c, float d, float e, float f)
            => C.AddTemplate(template.Tpl, a, b, c, d, e, f);
        public PdfTemplate CreateTemplate(float width, float height) => new PdfTemplate(C.CreateTemplate(width, height));
        public PdfOutline RootOutline => new PdfOutline(C.RootOutline);
        public void AddOutline(PdfOutline outline, string name) => C.AddOutline(outline.Outline, name);
        public void Transform(System.Drawing.Drawing2D.Matrix tx)
        {
            var m = tx.Elements;
            C.ConcatCtm(m[0], m[1], m[2], m[3], m[4], m[5]);
        }
    }

    public class PdfTemplate : PdfContentByte
    {
        internal P.PdfTemplate Tpl => (P.PdfTemplate)C;
        internal PdfTemplate(P.PdfTemplate t) : base(t) { }
    }

    public class PdfImportedPage : PdfTemplate
    {
        internal P.PdfImportedPage Page => (P.PdfImportedPage)C;
        internal PdfImportedPage(P.PdfImportedPage p) : base(p) { }
    }

    public class ColumnText
    {
        private readonly P.ColumnText ct;
        public ColumnText(PdfContentByte canvas) { ct = new P.ColumnText(canvas.C); }
        public int RunDirection { set => ct.RunDirection = value; }
        public void SetSimpleColumn(Phrase phrase, float llx, float lly, float urx, float ury, float leading, int alignment)
            => ct.SetSimpleColumn(phrase.P, llx, lly, urx, ury, leading, alignment);
        public int Go() => ct.Go();
    }

    public class BaseFont
    {
        public const string CP1252 = P.BaseFont.CP1252;
        public const bool EMBEDDED = P.BaseFont.EMBEDDED;
        internal readonly P.BaseFont B;
        private BaseFont(P.BaseFont b) { B = b; }
        public static BaseFont CreateFont(string name, string encoding, bool embedded) => new BaseFont(P.BaseFont.CreateFont(name, encoding, embedded));
    }
}
