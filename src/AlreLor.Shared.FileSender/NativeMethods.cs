/*
 * Guesses a file's MIME type from its first 256 bytes through the urlmon FindMimeFromData
 * function. GetMimeFromFile reads those bytes and passes them with no URL or proposed type. It
 * converts the returned wide string and frees the native memory. If the call fails with an
 * exception, it returns a generic type.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace AlreLor.Shared.FileSender
{
    static class NativeMethods
    {
        [DllImport("urlmon.dll", CharSet = CharSet.Auto)]
        private extern static uint FindMimeFromData(
             uint pBC,
             [MarshalAs(UnmanagedType.LPStr)] string pwzUrl,
             [MarshalAs(UnmanagedType.LPArray)] byte[] pBuffer,
             uint cbSize,
             [MarshalAs(UnmanagedType.LPStr)] string pwzMimeProposed,
             uint dwMimeFlags,
             out IntPtr ppwzMimeOut,
             uint dwReserverd
        );
        public static string GetMimeFromFile(string filename)
        {
            if (!File.Exists(filename))
                throw new FileNotFoundException(filename + " not found.");

            // Files shorter than 256 bytes leave the rest of the buffer zeroed, and all 256 bytes
            // are still passed to the native call.
            byte[] buffer = new byte[256];
            using (var fs = File.OpenRead(filename))
            {
                // A single Read call takes at most 256 bytes, or the whole file when it is
                // shorter.
                fs.Read(buffer, 0, fs.Length >= 256 ? 256 : (int)fs.Length);
            }
            try
            {
                IntPtr mimetype;
                // The native return code is ignored. Only an exception from the call or the
                // marshalling reaches the catch below.
                FindMimeFromData(0, null, buffer, 256, null, 0, out mimetype, 0);
                System.IntPtr mimeTypePtr = mimetype;
                string mime = Marshal.PtrToStringUni(mimeTypePtr);
                // The string is copied into managed memory first, then the native buffer is
                // released with the COM task allocator.
                Marshal.FreeCoTaskMem(mimeTypePtr);
                return mime;
            }
            catch
            {
                // Any failure in the conversion yields this fixed type instead of propagating.
                return "application/unknown";
            }
        }
    }
}
