// A small stand-in for the FreeImage .NET wrapper (namespace FreeImageAPI) over the native
// libfreeimage3, written here, not the published wrapper: only the members RalraNix calls, in the
// forms it calls them. Each one hands on to libfreeimage.so.3 (FreeImage.h); the image work is the
// native library's.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Runtime.InteropServices;

namespace FreeImageAPI
{
    // Values are those of FreeImage.h; only the names RalraNix uses, plus FIF_UNKNOWN.
    public enum FREE_IMAGE_FORMAT { FIF_UNKNOWN = -1, FIF_BMP = 0, FIF_JPEG = 2, FIF_PNG = 13, FIF_TIFF = 18 }

    public enum FREE_IMAGE_LOAD_FLAGS { DEFAULT = 0 }

    public enum FREE_IMAGE_SAVE_FLAGS { DEFAULT = 0, PNG_DEFAULT = 0, TIFF_DEFAULT = 0 }

    /// <summary>A native FIBITMAP*; the default value is null.</summary>
    public struct FIBITMAP
    {
        internal IntPtr Ptr;
        internal FIBITMAP(IntPtr ptr) { Ptr = ptr; }
        public bool IsNull { get { return Ptr == IntPtr.Zero; } }
    }

    /// <summary>A native FIMULTIBITMAP*; the default value is null.</summary>
    public struct FIMULTIBITMAP
    {
        internal IntPtr Ptr;
        internal FIMULTIBITMAP(IntPtr ptr) { Ptr = ptr; }
        public bool IsNull { get { return Ptr == IntPtr.Zero; } }
    }

    /// <summary>
    /// A native FIMEMORY*; the default value is null. RalraNix keeps one in a UInt32
    /// (CType(FreeImage.OpenMemory(...), UInt32)) and converts it back later. A 64-bit pointer does
    /// not fit in 32 bits, so the UInt32 is a number from a table here that maps back to the
    /// pointer; CloseMemory drops the entry. 0 stands for null; an unknown number throws.
    /// </summary>
    public struct FIMEMORY
    {
        internal IntPtr Ptr;
        internal FIMEMORY(IntPtr ptr) { Ptr = ptr; }
        public bool IsNull { get { return Ptr == IntPtr.Zero; } }

        static readonly object Gate = new object();
        static readonly Dictionary<uint, IntPtr> Pointers = new Dictionary<uint, IntPtr>();
        static readonly Dictionary<IntPtr, uint> Numbers = new Dictionary<IntPtr, uint>();
        static uint last;

        public static implicit operator uint(FIMEMORY memory)
        {
            if (memory.IsNull) return 0;
            lock (Gate)
            {
                uint number;
                if (!Numbers.TryGetValue(memory.Ptr, out number))
                {
                    do { number = ++last; } while (number == 0 || Pointers.ContainsKey(number));
                    Numbers.Add(memory.Ptr, number);
                    Pointers.Add(number, memory.Ptr);
                }
                return number;
            }
        }

        public static implicit operator FIMEMORY(uint number)
        {
            if (number == 0) return default(FIMEMORY);
            lock (Gate)
            {
                IntPtr ptr;
                if (!Pointers.TryGetValue(number, out ptr))
                    throw new InvalidCastException("No open FIMEMORY has the number " + number + ".");
                return new FIMEMORY(ptr);
            }
        }

        internal static void Forget(IntPtr ptr)
        {
            lock (Gate)
            {
                uint number;
                if (Numbers.TryGetValue(ptr, out number)) { Numbers.Remove(ptr); Pointers.Remove(number); }
            }
        }
    }

    public static class FreeImage
    {
        const string Lib = "libfreeimage.so.3";

        [DllImport(Lib)] static extern IntPtr FreeImage_Load(FREE_IMAGE_FORMAT fif, string filename, int flags);
        [DllImport(Lib)] static extern FREE_IMAGE_FORMAT FreeImage_GetFileType(string filename, int size);
        [DllImport(Lib)] static extern FREE_IMAGE_FORMAT FreeImage_GetFIFFromFilename(string filename);
        [DllImport(Lib)] static extern FREE_IMAGE_FORMAT FreeImage_GetFileTypeFromMemory(IntPtr stream, int size);
        [DllImport(Lib)] static extern IntPtr FreeImage_LoadFromMemory(FREE_IMAGE_FORMAT fif, IntPtr stream, int flags);
        [DllImport(Lib)] static extern IntPtr FreeImage_LoadMultiBitmapFromMemory(FREE_IMAGE_FORMAT fif, IntPtr stream, int flags);
        [DllImport(Lib)] static extern IntPtr FreeImage_OpenMultiBitmap(FREE_IMAGE_FORMAT fif, string filename, bool createNew, bool readOnly, bool keepCacheInMemory, int flags);
        [DllImport(Lib)] static extern int FreeImage_GetPageCount(IntPtr bitmap);
        [DllImport(Lib)] static extern IntPtr FreeImage_LockPage(IntPtr bitmap, int page);
        [DllImport(Lib)] static extern void FreeImage_UnlockPage(IntPtr bitmap, IntPtr data, bool changed);
        [DllImport(Lib)] static extern void FreeImage_AppendPage(IntPtr bitmap, IntPtr data);
        [DllImport(Lib)] static extern bool FreeImage_CloseMultiBitmap(IntPtr bitmap, int flags);
        [DllImport(Lib)] static extern void FreeImage_Unload(IntPtr dib);
        [DllImport(Lib)] static extern uint FreeImage_GetWidth(IntPtr dib);
        [DllImport(Lib)] static extern uint FreeImage_GetHeight(IntPtr dib);
        [DllImport(Lib)] static extern uint FreeImage_GetDotsPerMeterX(IntPtr dib);
        [DllImport(Lib)] static extern uint FreeImage_GetDotsPerMeterY(IntPtr dib);
        [DllImport(Lib)] static extern void FreeImage_SetDotsPerMeterX(IntPtr dib, uint res);
        [DllImport(Lib)] static extern void FreeImage_SetDotsPerMeterY(IntPtr dib, uint res);
        [DllImport(Lib)] static extern IntPtr FreeImage_GetPalette(IntPtr dib);
        [DllImport(Lib)] static extern IntPtr FreeImage_ConvertFromRawBits(IntPtr bits, int width, int height, int pitch, uint bpp, uint redMask, uint greenMask, uint blueMask, bool topdown);
        [DllImport(Lib)] static extern IntPtr FreeImage_OpenMemory(IntPtr data, uint sizeInBytes);
        [DllImport(Lib)] static extern void FreeImage_CloseMemory(IntPtr stream);
        [DllImport(Lib)] static extern uint FreeImage_WriteMemory(byte[] buffer, uint size, uint count, IntPtr stream);
        [DllImport(Lib)] static extern bool FreeImage_SeekMemory(IntPtr stream, IntPtr offset, int origin); // offset: C long
        [DllImport(Lib)] static extern bool FreeImage_SaveToMemory(FREE_IMAGE_FORMAT fif, IntPtr dib, IntPtr stream, int flags);
        [DllImport(Lib)] static extern bool FreeImage_AcquireMemory(IntPtr stream, ref IntPtr data, ref int sizeInBytes);
        [DllImport(Lib)] static extern IntPtr FreeImage_GetCopyrightMessage();

        // The native memory that holds the file bytes of each multi-page bitmap loaded from a stream;
        // it has to live as long as the bitmap, so CloseMultiBitmap closes it.
        static readonly Dictionary<IntPtr, IntPtr> StreamMemories = new Dictionary<IntPtr, IntPtr>();

        // Copies the stream, from its position to its end, into a new native FIMEMORY (read from 0).
        static IntPtr CopyToMemory(Stream stream)
        {
            var bytes = new MemoryStream();
            stream.CopyTo(bytes);
            IntPtr memory = FreeImage_OpenMemory(IntPtr.Zero, 0);
            FreeImage_WriteMemory(bytes.ToArray(), 1, (uint)bytes.Length, memory);
            FreeImage_SeekMemory(memory, IntPtr.Zero, 0 /* SEEK_SET */);
            return memory;
        }

        static uint Dpi(uint dotsPerMeter) { return (uint)Math.Round(dotsPerMeter * 0.0254); }

        /// <summary>Loads a file, its format found from its content or else from its name.</summary>
        public static FIBITMAP LoadEx(string filename)
        {
            FREE_IMAGE_FORMAT fif = FreeImage_GetFileType(filename, 0);
            if (fif == FREE_IMAGE_FORMAT.FIF_UNKNOWN) fif = FreeImage_GetFIFFromFilename(filename);
            return new FIBITMAP(FreeImage_Load(fif, filename, 0));
        }

        /// <summary>Decodes the stream, from its position to its end; the stream is not needed afterwards.</summary>
        public static FIBITMAP LoadFromStream(Stream stream, FREE_IMAGE_FORMAT format)
        {
            IntPtr memory = CopyToMemory(stream);
            try { return new FIBITMAP(FreeImage_LoadFromMemory(format, memory, 0)); }
            finally { FreeImage_CloseMemory(memory); }
        }

        /// <summary>
        /// Opens the stream's bytes (from its position) as a read-only multi-page bitmap. They are
        /// copied into a native FIMEMORY, handed back in <paramref name="memory"/>, which
        /// CloseMultiBitmap closes with the bitmap.
        /// </summary>
        public static FIMULTIBITMAP LoadMultiBitmapFromStream(Stream stream, FREE_IMAGE_FORMAT format, FREE_IMAGE_LOAD_FLAGS flags, ref FIMEMORY memory)
        {
            IntPtr mem = CopyToMemory(stream);
            IntPtr bitmap = FreeImage_LoadMultiBitmapFromMemory(format, mem, (int)flags);
            if (bitmap == IntPtr.Zero) { FreeImage_CloseMemory(mem); memory = default(FIMEMORY); }
            else { lock (StreamMemories) StreamMemories[bitmap] = mem; memory = new FIMEMORY(mem); }
            return new FIMULTIBITMAP(bitmap);
        }

        /// <summary>The format of the stream's content from its position; the position is put back.</summary>
        public static FREE_IMAGE_FORMAT GetFileTypeFromStream(Stream stream)
        {
            long start = stream.Position;
            IntPtr memory = CopyToMemory(stream);
            try { return FreeImage_GetFileTypeFromMemory(memory, 0); }
            finally { FreeImage_CloseMemory(memory); stream.Position = start; }
        }

        public static FREE_IMAGE_FORMAT GetFIFFromFilename(string filename)
        {
            return FreeImage_GetFIFFromFilename(filename);
        }

        public static FIMULTIBITMAP OpenMultiBitmap(FREE_IMAGE_FORMAT fif, string filename, bool create_new, bool read_only, bool keep_cache_in_memory,
                                                    FREE_IMAGE_LOAD_FLAGS flags = FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        {
            return new FIMULTIBITMAP(FreeImage_OpenMultiBitmap(fif, filename, create_new, read_only, keep_cache_in_memory, (int)flags));
        }

        public static int GetPageCount(FIMULTIBITMAP bitmap)
        {
            return bitmap.IsNull ? 0 : FreeImage_GetPageCount(bitmap.Ptr);
        }

        public static FIBITMAP LockPage(FIMULTIBITMAP bitmap, int page)
        {
            return new FIBITMAP(FreeImage_LockPage(bitmap.Ptr, page));
        }

        public static void UnlockPage(FIMULTIBITMAP bitmap, FIBITMAP page, bool changed)
        {
            FreeImage_UnlockPage(bitmap.Ptr, page.Ptr, changed);
        }

        public static void AppendPage(FIMULTIBITMAP bitmap, FIBITMAP data)
        {
            FreeImage_AppendPage(bitmap.Ptr, data.Ptr);
        }

        /// <summary>Closes the bitmap (saving it if it was opened for writing) and the memory it was loaded from, if any.</summary>
        public static bool CloseMultiBitmap(FIMULTIBITMAP bitmap, FREE_IMAGE_SAVE_FLAGS flags = FREE_IMAGE_SAVE_FLAGS.DEFAULT)
        {
            if (bitmap.IsNull) return false;
            bool closed = FreeImage_CloseMultiBitmap(bitmap.Ptr, (int)flags);
            IntPtr memory;
            lock (StreamMemories)
                if (StreamMemories.TryGetValue(bitmap.Ptr, out memory)) StreamMemories.Remove(bitmap.Ptr); else memory = IntPtr.Zero;
            if (memory != IntPtr.Zero) CloseMemory(new FIMEMORY(memory));
            return closed;
        }

        /// <summary>CloseMultiBitmap, then sets the caller's handle to null.</summary>
        public static bool CloseMultiBitmapEx(ref FIMULTIBITMAP bitmap)
        {
            bool closed = CloseMultiBitmap(bitmap);
            bitmap = default(FIMULTIBITMAP);
            return closed;
        }

        public static void Unload(FIBITMAP dib)
        {
            FreeImage_Unload(dib.Ptr);
        }

        /// <summary>Unload, then sets the caller's handle to null.</summary>
        public static void UnloadEx(ref FIBITMAP dib)
        {
            if (!dib.IsNull) FreeImage_Unload(dib.Ptr);
            dib = default(FIBITMAP);
        }

        public static uint GetWidth(FIBITMAP dib) { return FreeImage_GetWidth(dib.Ptr); }

        public static uint GetHeight(FIBITMAP dib) { return FreeImage_GetHeight(dib.Ptr); }

        /// <summary>Horizontal resolution in dots per inch (native: dots per metre).</summary>
        public static uint GetResolutionX(FIBITMAP dib) { return Dpi(FreeImage_GetDotsPerMeterX(dib.Ptr)); }

        /// <summary>Vertical resolution in dots per inch (native: dots per metre).</summary>
        public static uint GetResolutionY(FIBITMAP dib) { return Dpi(FreeImage_GetDotsPerMeterY(dib.Ptr)); }

        /// <summary>With IntPtr.Zero and 0, a new empty memory stream for writing.</summary>
        public static FIMEMORY OpenMemory(IntPtr data, uint size_in_bytes)
        {
            return new FIMEMORY(FreeImage_OpenMemory(data, size_in_bytes));
        }

        public static bool SaveToMemory(FREE_IMAGE_FORMAT fif, FIBITMAP dib, FIMEMORY stream, FREE_IMAGE_SAVE_FLAGS flags)
        {
            return FreeImage_SaveToMemory(fif, dib.Ptr, stream.Ptr, (int)flags);
        }

        /// <summary>The memory's own buffer and its length; valid until CloseMemory.</summary>
        public static bool AcquireMemory(FIMEMORY stream, ref IntPtr data, ref int size_in_bytes)
        {
            return FreeImage_AcquireMemory(stream.Ptr, ref data, ref size_in_bytes);
        }

        public static void CloseMemory(FIMEMORY stream)
        {
            if (stream.IsNull) return;
            FIMEMORY.Forget(stream.Ptr);
            FreeImage_CloseMemory(stream.Ptr);
        }

        /// <summary>
        /// A new FreeImage bitmap with the pixels, palette and resolution of a GDI+ bitmap: 1, 4 and
        /// 8 bpp indexed and 24 bpp are kept as they are, 32 bpp without alpha becomes 24 bpp and
        /// anything else 32 bpp with alpha.
        /// </summary>
        public static FIBITMAP CreateFromBitmap(Bitmap bitmap)
        {
            PixelFormat format = bitmap.PixelFormat;
            uint bpp;
            switch (format)
            {
                case PixelFormat.Format1bppIndexed: bpp = 1; break;
                case PixelFormat.Format4bppIndexed: bpp = 4; break;
                case PixelFormat.Format8bppIndexed: bpp = 8; break;
                case PixelFormat.Format24bppRgb: bpp = 24; break;
                case PixelFormat.Format32bppRgb: format = PixelFormat.Format24bppRgb; bpp = 24; break;
                default: format = PixelFormat.Format32bppArgb; bpp = 32; break;
            }
            int width = bitmap.Width, height = bitmap.Height;
            BitmapData data = bitmap.LockBits(new Rectangle(0, 0, width, height), ImageLockMode.ReadOnly, format);
            IntPtr dib;
            try
            {
                // GDI+ rows are top-down, BGR(A) in memory as FreeImage's on little-endian machines.
                dib = FreeImage_ConvertFromRawBits(data.Scan0, width, height, data.Stride, bpp, 0x00FF0000, 0x0000FF00, 0x000000FF, true);
            }
            finally { bitmap.UnlockBits(data); }
            if (dib == IntPtr.Zero) return default(FIBITMAP);
            if (bpp <= 8)
            {
                Color[] entries = bitmap.Palette.Entries;
                IntPtr palette = FreeImage_GetPalette(dib); // RGBQUAD: blue, green, red, reserved
                for (int i = 0; i < entries.Length && i < (1 << (int)bpp); i++)
                    Marshal.WriteInt32(palette, i * 4, entries[i].ToArgb() & 0x00FFFFFF);
            }
            FreeImage_SetDotsPerMeterX(dib, (uint)Math.Round(bitmap.HorizontalResolution / 0.0254));
            FreeImage_SetDotsPerMeterY(dib, (uint)Math.Round(bitmap.VerticalResolution / 0.0254));
            return new FIBITMAP(dib);
        }

        public static string GetCopyrightMessage()
        {
            // A static native string: read it, never free it.
            return Marshal.PtrToStringAnsi(FreeImage_GetCopyrightMessage());
        }
    }
}
