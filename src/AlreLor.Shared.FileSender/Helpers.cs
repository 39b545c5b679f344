/*
 * Loads resources embedded in the calling assembly as streams. It can also return a decrypted,
 * UTF-8 re-encoded copy of a resource for use as an in-memory stream. GetEncryptedResourceStream
 * reads the raw resource through GetResourceStream and decrypts its full text with
 * Symmetric.QuickDecrypt.
 */
using System.IO;
using System.Reflection;
using System.Resources;
using System.Text;

namespace AlreLor.Shared.FileSender
{
    class Helpers
    {
        private Helpers() { }
        public static Stream GetResourceStream(string EmbededResourcefileName)
        {
            // The lookup uses the assembly of the direct caller. Assembly "MyLib" and file
            // "x.json" give the resource name "MyLib.Resources.x.json".
            var assembly = Assembly.GetCallingAssembly();
            string fullname = assembly.GetName().Name + ".Resources." + EmbededResourcefileName;
            Stream resourceStream = assembly.GetManifestResourceStream(fullname);
            if (resourceStream == null)
            {
                // A missing resource throws here rather than returning null to the caller.
                throw new MissingManifestResourceException("Missing resource file for AlreLor.Shared.FileSender: " + EmbededResourcefileName);
            }
            resourceStream.Seek(0, SeekOrigin.Begin);
            return resourceStream;
        }
        public static Stream GetEncryptedResourceStream(string EmbededResourcefileName)
        {
            string encodedSendViaMAPI = string.Empty;
            using (var stream = GetResourceStream(EmbededResourcefileName))
            {
                stream.Seek(0, SeekOrigin.Begin);
                // The whole resource is read as text and decrypted in one call. The source stream
                // is disposed when the using block ends.
                encodedSendViaMAPI = AlreLor.Cryptography.Symmetric.QuickDecrypt(new StreamReader(stream).ReadToEnd());
            }
            MemoryStream memoryStream = new MemoryStream();
            // The writer is flushed but not disposed, because disposing it would close the memory
            // stream being returned.
            var sw = new StreamWriter(memoryStream, Encoding.UTF8);
            sw.Write(encodedSendViaMAPI);
            sw.Flush();
            // The stream is rewound so that readers start at the first decrypted byte.
            memoryStream.Position = 0;
            return memoryStream;
        }
    }
}
