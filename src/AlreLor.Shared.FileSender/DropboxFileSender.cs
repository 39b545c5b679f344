/*
 * Uploads every path in the inherited Files list into one Dropbox folder, authenticating with the
 * configured OAuth 2 access token. SendFilesAsync checks the token, the folder name and the file
 * count, then opens one client on a thread-pool task. It streams each file in turn to a path made
 * from the folder and the file name, using WriteMode to decide what happens to an existing file.
 * The result is a fixed message naming the folder.
 */
using Dropbox.Api;
using Dropbox.Api.Files;
using System;
using System.ComponentModel;
using System.IO;
using System.Threading.Tasks;

namespace AlreLor.Shared.FileSender
{
    public class DropboxFileSender : FileSenderService
    {
        public DropboxFileSender()
        {
            ServiceName = "Dropbox (Beta)";
        }

        [Description("The OAuth 2 access token to make the client request.")]
        public string AccessToken { get; set; }
        [Description("The name of the folder to contain the files.")]
        public string FolderName { get; set; }
        [Description("The intent when writing the files.")]
        public WriteMode WriteMode { get; set; }

        public override async Task<string> SendFilesAsync()
        {
            if (string.IsNullOrWhiteSpace(AccessToken))
                throw new InvalidOperationException("No access token specified.");
            if (string.IsNullOrWhiteSpace(FolderName))
                throw new InvalidOperationException("No folder name specified.");
            if (this.Files.Count == 0)
                throw new InvalidOperationException("No files specified.");
            await Task.Run(async () =>
            {
                using (var dbx = new DropboxClient(AccessToken))
                {
                    foreach (var item in this.Files)
                    {
                        // Each local file is opened for reading only for the length of its own
                        // upload and closed before the next one starts.
                        using (var fs = File.OpenRead(item))
                        {
                            // Folder "Reports" with file "C:\x\a.txt" gives the path
                            // "/Reports/a.txt". An upload that throws ends the loop, and files
                            // sent before it stay in Dropbox.
                            await dbx.Files.UploadAsync(mode: this.WriteMode, path: "/" + this.FolderName + "/" + Path.GetFileName(item), body: fs);
                        }
                    }
                }
            });
            return "Files are sent to the Dropbox folder: \r\n" + FolderName + "\r\n\r\nBETA: this feature is in beta test, so please report any problems to the developer. We are sorry if it didn't worked properly.";
        }

    }
}
