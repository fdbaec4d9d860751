using System.Runtime.InteropServices;

namespace SmartOcrSdk
{
    /// <summary>
    /// StdCall must match the native side; the delegate passed to the engine has to stay alive for
    /// as long as the engine may call it.
    /// </summary>
    [UnmanagedFunctionPointer(CallingConvention.StdCall)]
    public delegate int OcrProgressCallbackDelegate(
        /* like - OCR_EVENT_PROGRESS */
        [In, MarshalAs(UnmanagedType.I4)] int nEvent,
        
        /* progress value, valid if message is OCR_EVENT_PROGRESS */
        [In, MarshalAs(UnmanagedType.R8)] double dProgress,
        
        /* pointer to a variable that was specified as argument for callback data in OCR_SetProgressCallback function */
        [In] nint pCallbackData);

    /// <summary>
    /// The bitmap handle arrives with data events; nothing in this program calls this delegate.
    /// </summary>
    [UnmanagedFunctionPointer(CallingConvention.StdCall)]
    public delegate int OcrScanCallbackDelegate(
        /* like - OCR_EVENT_DATA */
        [In, MarshalAs(UnmanagedType.I4)] int nEvent,

        /* contains a handle to a bitmap with scanned data */
        [In] nint hBitmap,

        /* reserved - not used in this sample code */
        [In] nint pCallbackData);
}
