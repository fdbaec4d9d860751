/*
 * Declares the native OCR engine's entry points as standard-call imports. The tests use them in
 * this order: add an image page, load a region template for that page, recognise, read texts or
 * export, then release everything. Pages and regions live inside the native library, so every
 * caller in the process sees the same engine state.
 */
using System.Runtime.InteropServices;
using System.Text;

namespace SmartOcrSdk
{
    /// <summary>
    /// The engine's exported functions, as both demo programs call them; each returns -1 on error.
    /// </summary>
    public class SmartOcrSdkExports
    {
        /// <summary>
        /// Every import binds to this one library by file name, which is looked up when a function
        /// is first called.
        /// </summary>
        private const string EngineDll = "SmartOCR_SDK.dll";

        /// <summary>
        /// CharSet.Ansi passes each .NET string as a narrow 8-bit string.
        /// </summary>
        [DllImport(EngineDll, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Ansi)]
        public static extern int OCR_Init(string a, string b, string redistsPath, string d);

        [DllImport(EngineDll, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Ansi)]
        public static extern int OCR_AddPageFromImage(string imageFile);

        [DllImport(EngineDll, CallingConvention = CallingConvention.StdCall)]
        public static extern int OCR_RemoveAllPages();

        [DllImport(EngineDll, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Ansi)]
        public static extern int OCR_LoadRegionTemplate(string templateFile, int pageIndex);

        /// <summary>
        /// pageIndex is zero-based. The delegate is only guaranteed to stay alive for the length of
        /// the call.
        /// </summary>
        [DllImport(EngineDll, CallingConvention = CallingConvention.StdCall)]
        public static extern int OCR_RecognizePage(int pageIndex, OcrProgressCallbackDelegate callback, nint pCallbackData);

        [DllImport(EngineDll, CallingConvention = CallingConvention.StdCall)]
        public static extern int OCR_RecognizeAllPages(OcrProgressCallbackDelegate callback, nint pCallbackData);

        /// <summary>
        /// Returns -1 for a page index that holds no page, and after a release. The tests use this
        /// to check which pages exist.
        /// </summary>
        [DllImport(EngineDll, CallingConvention = CallingConvention.StdCall)]
        public static extern int OCR_GetRegionCountInPage(int pageIndex);

        /// <summary>
        /// The engine writes the region's text into the caller's StringBuilder, so length should
        /// not exceed that builder's capacity.
        /// </summary>
        [DllImport(EngineDll, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Ansi)]
        public static extern int OCR_GetRecognizedTextFromPageRegion(int pageIndex, int regionIndex, StringBuilder text, int length);

        [DllImport(EngineDll, CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Ansi)]
        public static extern int OCR_ExportDocument(string outputFile, int format, int a, int b, int c);

        [DllImport(EngineDll, CallingConvention = CallingConvention.StdCall)]
        public static extern int OCR_ReleaseAll();
    }
}
