// Facade with the old iTextSharp 4.x names that RalraNix calls (PDF object model of
// iTextSharp.text.pdf), handing on to iTextSharp.LGPLv2.Core. Written here, not the original
// library. Each class holds the port's object; objects the port hands back are wrapped in the
// facade class that matches their kind (so DirectCast to PdfStream / PRStream works).
extern alias port;
using System;
using P = port::iTextSharp.text.pdf;

namespace iTextSharp.text.pdf
{
    public class PdfObject
    {
        internal readonly P.PdfObject Obj;
        internal PdfObject(P.PdfObject o) { Obj = o; }
        public bool IsStream() => Obj.IsStream();
        public override string ToString() => Obj.ToString();

        /// <summary>
        /// A port object whose class is not listed here comes back as the nearest listed wrapper or
        /// as a plain PdfObject. A port PdfDate comes back as a PdfString, and a PdfOutline or
        /// PdfSignature as a PdfDictionary, so casting the result to PdfDate or PdfOutline fails
        /// where the old API's object was of that class.
        /// </summary>
        internal static PdfObject Wrap(P.PdfObject o)
        {
            switch (o)
            {
                case null: return null;
                case P.PrStream s: return new PRStream(s);
                case P.PdfStream s: return new PdfStream(s);
                case P.PdfDictionary d: return new PdfDictionary(d);
                case P.PdfArray a: return new PdfArray(a);
                case P.PdfString s: return new PdfString(s);
                case P.PdfName n: return new PdfName(n);
                case P.PdfIndirectReference r: return new PdfIndirectReference(r);
                default: return new PdfObject(o);
            }
        }
    }

    /// <summary>
    /// Equals and GetHashCode are not overridden. Two PdfName wrappers of the same name are
    /// therefore unequal and hash apart, also as Hashtable keys, unlike the old API's PdfName,
    /// which compares by its bytes.
    /// </summary>
    public class PdfName : PdfObject
    {
        internal P.PdfName N => (P.PdfName)Obj;
        internal PdfName(P.PdfName n) : base(n) { }
        public PdfName(string name) : base(new P.PdfName(name)) { }

        public static readonly PdfName ADBE_PKCS7_DETACHED = new PdfName(P.PdfName.AdbePkcs7Detached);
        public static readonly PdfName ADBE_PKCS7_SHA1 = new PdfName(P.PdfName.AdbePkcs7Sha1);
        public static readonly PdfName ADOBE_PPKLITE = new PdfName(P.PdfName.AdobePpklite);
        public static readonly PdfName ADOBE_PPKMS = new PdfName(P.PdfName.AdobePpkms);
        public static readonly PdfName ALTERNATE = new PdfName(P.PdfName.Alternate);
        public static readonly PdfName CONTENTS = new PdfName(P.PdfName.Contents);
        public static readonly PdfName DESTOUTPUTPROFILE = new PdfName(P.PdfName.Destoutputprofile);
        public static readonly PdfName GTS_PDFA1 = new PdfName(P.PdfName.GtsPdfa1);
        public static readonly PdfName IMAGE = new PdfName(P.PdfName.Image);
        public static readonly PdfName INFO = new PdfName(P.PdfName.Info);
        public static readonly PdfName LANG = new PdfName(P.PdfName.Lang);
        public static readonly PdfName MARKINFO = new PdfName(P.PdfName.Markinfo);
        public static readonly PdfName OUTPUTCONDITION = new PdfName(P.PdfName.Outputcondition);
        public static readonly PdfName OUTPUTCONDITIONIDENTIFIER = new PdfName(P.PdfName.Outputconditionidentifier);
        public static readonly PdfName OUTPUTINTENT = new PdfName(P.PdfName.Outputintent);
        public static readonly PdfName OUTPUTINTENTS = new PdfName(P.PdfName.Outputintents);
        public static readonly PdfName S = new PdfName(P.PdfName.S);
        public static readonly PdfName STRUCTTREEROOT = new PdfName(P.PdfName.Structtreeroot);
        public static readonly PdfName SUBTYPE = new PdfName(P.PdfName.Subtype);
    }

    public class PdfString : PdfObject
    {
        internal PdfString(P.PdfString s) : base(s) { }
        public PdfString(string value) : base(new P.PdfString(value)) { }
        public PdfString(byte[] bytes) : base(new P.PdfString(bytes)) { }
        public PdfString SetHexWriting(bool hexWriting) { ((P.PdfString)Obj).SetHexWriting(hexWriting); return this; }
    }

    public class PdfDate : PdfString
    {
        internal P.PdfDate Date => (P.PdfDate)Obj;
        public PdfDate(DateTime d) : base(new P.PdfDate(d)) { }
    }

    public class PdfIndirectReference : PdfObject
    {
        internal PdfIndirectReference(P.PdfIndirectReference r) : base(r) { }
    }

    public class PdfIndirectObject
    {
        private readonly P.PdfIndirectObject io;
        internal PdfIndirectObject(P.PdfIndirectObject o) { io = o; }
        public PdfIndirectReference IndirectReference => new PdfIndirectReference(io.IndirectReference);
    }

    public class PdfArray : PdfObject
    {
        internal PdfArray(P.PdfArray a) : base(a) { }
        public PdfArray(PdfObject obj) : base(new P.PdfArray(obj.Obj)) { }
    }

    public class PdfDestination : PdfArray
    {
        internal P.PdfDestination Dest => (P.PdfDestination)Obj;
        public PdfDestination(int type, float parameter) : base(new P.PdfDestination(type, parameter)) { }
    }

    public class PdfDictionary : PdfObject
    {
        internal P.PdfDictionary Dict => (P.PdfDictionary)Obj;
        internal PdfDictionary(P.PdfDictionary d) : base(d) { }
        public PdfDictionary() : base(new P.PdfDictionary()) { }
        public PdfDictionary(PdfName type) : base(new P.PdfDictionary(type.N)) { }
        public void Put(PdfName key, PdfObject value) => Dict.Put(key.N, value?.Obj);
        public void Remove(PdfName key) => Dict.Remove(key.N);
        public PdfObject Get(PdfName key) => Wrap(Dict.Get(key.N));
        public PdfDictionary GetAsDict(PdfName key) { var d = Dict.GetAsDict(key.N); return d == null ? null : new PdfDictionary(d); }
        public PdfString GetAsString(PdfName key) { var s = Dict.GetAsString(key.N); return s == null ? null : new PdfString(s); }
    }

    public class PdfStream : PdfDictionary
    {
        internal PdfStream(P.PdfStream s) : base(s) { }
    }

    public class PRStream : PdfStream
    {
        internal PRStream(P.PrStream s) : base(s) { }
    }

    public class ICC_Profile
    {
        internal readonly P.IccProfile Icc;
        private ICC_Profile(P.IccProfile icc) { Icc = icc; }
        public static ICC_Profile GetInstance(string file) => new ICC_Profile(P.IccProfile.GetInstance(file));
    }

    public class PdfICCBased : PdfStream
    {
        public PdfICCBased(ICC_Profile profile) : base(new P.PdfIccBased(profile.Icc)) { }
    }

    public class PdfSignature : PdfDictionary
    {
        internal P.PdfSignature Sig => (P.PdfSignature)Obj;
        public PdfSignature(PdfName filter, PdfName subFilter) : base(new P.PdfSignature(filter.N, subFilter.N)) { }
        public PdfDate Date { set => Sig.Date = value?.Date; }
        public string Name { set => Sig.Name = value; }
        public string Reason { set => Sig.Reason = value; }
        public string Location { set => Sig.Location = value; }
    }

    public class PdfOutline : PdfDictionary
    {
        internal P.PdfOutline Outline => (P.PdfOutline)Obj;
        internal PdfOutline(P.PdfOutline o) : base(o) { }
        public PdfOutline(PdfOutline parent, PdfDestination destination, string title)
            : base(new P.PdfOutline(parent.Outline, destination.Dest, title)) { }
    }
}
