// Facade with the old iTextSharp 4.x names that RalraNix calls (iTextSharp.text.xml.xmp),
// handing on to iTextSharp.LGPLv2.Core. Written here, not the original library.
extern alias port;
using System.Collections;
using System.IO;

namespace iTextSharp.text.xml.xmp
{
    public class XmpWriter
    {
        private readonly port::iTextSharp.text.xml.xmp.XmpWriter w;
        // info: the document's Info entries (key -> value), written as XMP.
        public XmpWriter(Stream os, Hashtable info) { w = new port::iTextSharp.text.xml.xmp.XmpWriter(os, pdf.Carry.Strings(info)); }
        public void Close() => w.Close();
    }
}
