/*
 * Copies every path in the inherited Files list into one local folder and keeps each file's name.
 * SendFilesAsync checks the folder name and the file count, then creates the folder and copies the
 * files in turn on a thread-pool task. Overwrite decides whether an existing file of the same name
 * is replaced. The result is a fixed message naming the folder.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Threading.Tasks;

namespace AlreLor.Shared.FileSender
{
    public class LocalFileSender : FileSenderService
    {
        public LocalFileSender()
        {
            ServiceName = "Local Disk Drive (Beta)";
        }

        [Description("The name of the description folder.")]
        public string FolderName { get; set; }
        [Description("The intent when writing the files.")]
        public bool Overwrite { get; set; }

        public override async Task<string> SendFilesAsync()
        {
            if (string.IsNullOrWhiteSpace(FolderName))
                throw new InvalidOperationException("No folder name specified.");
            if (this.Files.Count == 0)
                throw new InvalidOperationException("No files specified.");
            await Task.Run(() =>
            {
                // The call creates any missing parent folders and does nothing when the folder
                // already exists. A relative name resolves against the current directory.
                Directory.CreateDirectory(FolderName);
                foreach (var item in this.Files)
                {
                    // With Overwrite false, an existing target throws IOException and ends the
                    // loop, and files copied before it remain.
                    File.Copy(item, Path.Combine(FolderName, Path.GetFileName(item)), Overwrite);
                }
            });
            return "Files are copied to the folder: \r\n" + FolderName + "\r\n\r\nBETA: this feature is in beta test, so please report any problems to the developer. We are sorry if it didn't worked properly.";

        }

    }
}
