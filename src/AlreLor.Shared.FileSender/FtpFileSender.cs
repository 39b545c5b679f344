/*
 * Uploads every path in the inherited Files list to an FTP folder URI with one WebRequest per
 * file. The file is streamed in fixed-size chunks, and then the response is read. Overwrite
 * chooses both the target and the method. When it is true, each file goes to its own name under
 * the folder. When it is false, the request goes to the folder URI and the server picks a unique
 * name. Credential falls back to the process's default network credentials when it is null.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Net;
using System.Threading.Tasks;

namespace AlreLor.Shared.FileSender
{
    public class FtpFileSender : FileSenderService
    {
        [Description("The URI of the folder to upload the files to.")]
        public Uri Uri { get; set; }
        [Description("The intent when writing the files.")]
        public bool Overwrite { get; set; }
        [Description("The credentials used to authenticate the user."), TypeConverter(typeof(ExpandableObjectConverter))]
        public NetworkCredential Credential { get; set; } = new NetworkCredential();
        public FtpFileSender()
        {
            ServiceName = "File Transfer Protocol - FTP (Beta)";
        }

        public override async Task<string> SendFilesAsync()
        {
            if (this.Uri is null)
                throw new InvalidOperationException("No URI specified.");
            if (this.Files.Count == 0)
                throw new InvalidOperationException("No files specified.");
            await Task.Run(async () =>
            {
                foreach (var item in this.Files)
                {
                    WebRequest req = WebRequest.Create(this.Overwrite ? new Uri(this.Uri.AbsoluteUri.TrimEnd('/') + "/" + Uri.EscapeDataString(Path.GetFileName(item))) : this.Uri);
                    req.Credentials = this.Credential ?? CredentialCache.DefaultNetworkCredentials;
                    // UploadFileWithUniqueName lets the server choose the stored name, so existing
                    // files are never replaced in that mode.
                    req.Method = this.Overwrite ? WebRequestMethods.Ftp.UploadFile : WebRequestMethods.Ftp.UploadFileWithUniqueName;
                    using (FileStream localStream = File.OpenRead(item))
                    using (Stream remoteStream = await req.GetRequestStreamAsync())
                    {
                        // The file is copied in chunks of up to 250000 bytes. Only readcount bytes
                        // are written each pass, so the last partial chunk is not padded.
                        byte[] buffer = new byte[250000];
                        int readcount;
                        while ((readcount = await localStream.ReadAsync(buffer, 0, buffer.Length)) > 0)
                        {
                            await remoteStream.WriteAsync(buffer, 0, readcount);
                        }
                    }
                    // The response is read only after the request stream is closed, so that the
                    // server's reply to the finished upload is received. An FTP error status
                    // surfaces here as an exception and stops the remaining files.
                    using (WebResponse response = await req.GetResponseAsync())
                    {
                    }
                }
            });
            return "Files are uploaded to the following FTP URI: \r\n" + this.Uri.ToString() + "\r\n\r\nBETA: this feature is in beta test, so please report any problems to the developer. We are sorry if it didn't worked properly.";
        }

    }
}
