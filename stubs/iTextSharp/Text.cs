// Facade with the old iTextSharp 4.x names that RalraNix calls (namespace iTextSharp.text),
// handing on to iTextSharp.LGPLv2.Core. Written here, not the original library: only the
// members RalraNix uses, each forwarding to the port's object it holds.
extern alias port;
using System.IO;
using T = port::iTextSharp.text;

namespace iTextSharp.text
{
    public class Rectangle
    {
        internal readonly T.Rectangle R;
        internal Rectangle(T.Rectangle r) { R = r; }
        public Rectangle(float urx, float ury) : this(new T.Rectangle(urx, ury)) { }
        public Rectangle(float llx, float lly, float urx, float ury) : this(new T.Rectangle(llx, lly, urx, ury)) { }
        public float Width => R.Width;
        public float Height => R.Height;
        public float Left => R.Left;
        public float Bottom => R.Bottom;
    }

    public static class PageSize
    {
        public static readonly Rectangle A4 = new Rectangle(T.PageSize.A4);
    }

    public static class Element
    {
        public const int ALIGN_LEFT = T.Element.ALIGN_LEFT;
        public const int ALIGN_CENTER = T.Element.ALIGN_CENTER;
    }

    public class Document
    {
        internal readonly T.Document D;
        public Document() { D = new T.Document(); }
        public Document(Rectangle pageSize) { D = new T.Document(pageSize.R); }
        public Document(Rectangle pageSize, float marginLeft, float marginRight, float marginTop, float marginBottom)
        { D = new T.Document(pageSize.R, marginLeft, marginRight, marginTop, marginBottom); }
        public void Open() => D.Open();
        // The writer's output, closed with the document as the old API did (the port leaves it open).
        internal Stream Salida;
        public void Close() { D.Close(); Salida?.Close(); }
        public bool NewPage() => D.NewPage();
        public bool SetPageSize(Rectangle pageSize) => D.SetPageSize(pageSize.R);
        public bool AddKeywords(string keywords) => D.AddKeywords(keywords);
        /// <summary>
        /// Takes only a Paragraph, where the old API's Add took any element.
        /// </summary>
        public bool Add(Paragraph element) => D.Add(element.P);
    }

    public class Image : Rectangle
    {
        internal T.Image I => (T.Image)R;
        internal Image(T.Image i) : base(i) { }
        public static Image GetInstance(byte[] imgb) => new Image(T.Image.GetInstance(imgb));
        public static Image GetInstance(pdf.PdfTemplate template) => new Image(T.Image.GetInstance(template.Tpl));
        public void ScalePercent(float percent) => I.ScalePercent(percent);
        public void ScalePercent(float percentX, float percentY) => I.ScalePercent(percentX, percentY);
        public void ScaleAbsolute(float newWidth, float newHeight) => I.ScaleAbsolute(newWidth, newHeight);
        public void SetAbsolutePosition(float absoluteX, float absoluteY) => I.SetAbsolutePosition(absoluteX, absoluteY);
        public bool Interpolation { set => I.Interpolation = value; }
        public float RotationDegrees { set => I.RotationDegrees = value; }
    }

    public class Font
    {
        public const int NORMAL = T.Font.NORMAL;
        internal readonly T.Font F;
        internal Font(T.Font f) { F = f; }
        public Font(Font other) : this(new T.Font(other.F)) { }
        public Font(pdf.BaseFont bf) : this(new T.Font(bf.B)) { }
        public Font(pdf.BaseFont bf, float size) : this(new T.Font(bf.B, size)) { }
        public Font(pdf.BaseFont bf, float size, int style) : this(new T.Font(bf.B, size, style)) { }
    }

    public static class FontFactory
    {
        public static Font GetFont(string fontname, float size, int style) => new Font(T.FontFactory.GetFont(fontname, size, style));
    }

    public class Phrase
    {
        internal readonly T.Phrase P;
        internal Phrase(T.Phrase p) { P = p; }
        public Phrase(string str, Font font) : this(new T.Phrase(str, font.F)) { }
    }

    public class Paragraph : Phrase
    {
        public Paragraph(string str) : base(new T.Paragraph(str)) { }
        public Paragraph(string str, Font font) : base(new T.Paragraph(str, font.F)) { }
    }
}
