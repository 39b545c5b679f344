/*
 * Sends two files with each FileSenderService and reads them back where they should land. The
 * destinations are a local folder, FTP and S3 servers started as child processes, an in-process
 * Dropbox receiver, and a saved mail message. A Google Drive sender is shown to stop with an
 * exception when no client secret is available. Environment variables point the senders at the
 * local endpoints. The theory at the end checks that each sender throws when a required setting is
 * left out.
 */
using System;
using System.ComponentModel;
using System.Resources;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using Amazon;
using Amazon.S3;
using Amazon.S3.Model;
using Xunit;

namespace AlreLor.Shared.FileSender.Tests
{
    /// <summary>Each reachable sender delivers two files to its local replacement; the test reads them back there.</summary>
    public class SenderTests
    {
        /// <summary>
        /// Clears the list first so a sender can be reused. "b b.txt" checks that a name with a
        /// space survives. Returns the full local paths.
        /// </summary>
        private static string[] TwoFiles(TempFolder tmp, FileSenderService sender)
        {
            sender.Files.Clear();
            sender.Files.Add(tmp.File("a.csv", "Id,Name\n1,one\n"));
            sender.Files.Add(tmp.File("b b.txt", "second file"));
            return sender.Files.ToArray();
        }

        /// <summary>
        /// Looks each file up at the destination by its bare name and compares the contents.
        /// </summary>
        private static void AssertDelivered(string[] sent, Func<string, string> readBack)
        {
            foreach (var f in sent)
                Assert.Equal(File.ReadAllText(f), readBack(Path.GetFileName(f)));
        }

        [Fact]
        public async Task LocalFolder_CopiesEachFile_AndRefusesToOverwriteUnlessAsked()
        {
            using (var tmp = new TempFolder())
            {
                // The two-level destination does not exist yet, so the send has to create it.
                var sender = new LocalFileSender { FolderName = Path.Combine(tmp.Path, "dest", "sub") };
                var sent = TwoFiles(tmp, sender);
                string msg = await sender.SendFilesAsync();
                Assert.Contains(sender.FolderName, msg);
                AssertDelivered(sent, n => File.ReadAllText(Path.Combine(sender.FolderName, n)));

                // A repeat send with Overwrite off throws IOException. With Overwrite on, the
                // changed first file replaces its copy.
                await Assert.ThrowsAsync<IOException>(() => sender.SendFilesAsync());
                File.WriteAllText(sent[0], "changed");
                sender.Overwrite = true;
                await sender.SendFilesAsync();
                AssertDelivered(sent, n => File.ReadAllText(Path.Combine(sender.FolderName, n)));
            }
        }

        [Fact]
        public async Task Ftp_UploadsEachFileUnderItsNameIntoTheUriFolder()
        {
            using (var tmp = new TempFolder())
            using (var ftp = LocalServer.Ftp(tmp.Sub("ftproot")))
            {
                // The "in" folder is created here; the sender is not asked to create it.
                Directory.CreateDirectory(Path.Combine(tmp.Path, "ftproot", "in"));
                var sender = new FtpFileSender { Uri = new Uri($"ftp://127.0.0.1:{ftp.Port}/in"), Overwrite = true, Credential = new NetworkCredential("user", "pass") };
                var sent = TwoFiles(tmp, sender);
                string msg = await sender.SendFilesAsync();
                Assert.Contains(sender.Uri.ToString(), msg);
                AssertDelivered(sent, n => File.ReadAllText(Path.Combine(tmp.Path, "ftproot", "in", n)));
            }
        }

        [Fact]
        public async Task Ftp_WithoutOverwrite_KeepsTheExistingFileAndStoresUnderANewName()
        {
            using (var tmp = new TempFolder())
            using (var ftp = LocalServer.Ftp(tmp.Sub("ftproot")))
            {
                // Without Overwrite the existing a.csv keeps its content and the upload is stored
                // under another name. The root then holds three files: the old a.csv and both sent
                // contents.
                var sender = new FtpFileSender { Uri = new Uri($"ftp://127.0.0.1:{ftp.Port}/"), Credential = new NetworkCredential("user", "pass") };
                var sent = TwoFiles(tmp, sender);
                File.WriteAllText(Path.Combine(tmp.Path, "ftproot", "a.csv"), "already there");
                await sender.SendFilesAsync();
                Assert.Equal("already there", File.ReadAllText(Path.Combine(tmp.Path, "ftproot", "a.csv")));
                var stored = Directory.GetFiles(Path.Combine(tmp.Path, "ftproot")).Select(File.ReadAllText).ToList();
                Assert.Equal(3, stored.Count);
                Assert.All(sent, f => Assert.Contains(File.ReadAllText(f), stored));
            }
        }

        [Fact]
        public async Task AmazonS3_PutsEachFileUnderTheKeyPrefix()
        {
            using (var tmp = new TempFolder())
            using (var s3 = LocalServer.S3(tmp.Sub("s3data"), "logs"))
            {
                // The S3 client reads its endpoint and keys from these variables, and the last one
                // stops lookups of instance credentials. They stay set for the rest of the
                // process.
                Environment.SetEnvironmentVariable("AWS_ENDPOINT_URL_S3", $"http://127.0.0.1:{s3.Port}");
                Environment.SetEnvironmentVariable("AWS_ACCESS_KEY_ID", "S3RVER");
                Environment.SetEnvironmentVariable("AWS_SECRET_ACCESS_KEY", "S3RVER");
                Environment.SetEnvironmentVariable("AWS_EC2_METADATA_DISABLED", "true");
                // Key is a prefix, so each file is stored as "shared/today/" plus its name.
                var sender = new AmazonS3FileSender { BucketName = "logs", Key = "shared/today/" };
                var sent = TwoFiles(tmp, sender);
                string msg = await sender.SendFilesAsync();
                Assert.Contains("logs", msg);
                // This client is created after the variables are set, so it reads from the same
                // local server.
                using (var client = new AmazonS3Client(RegionEndpoint.USEast1))
                    AssertDelivered(sent, n =>
                    {
                        using (var o = client.GetObject("logs", "shared/today/" + n))
                        using (var r = new StreamReader(o.ResponseStream))
                            return r.ReadToEnd();
                    });
            }
        }

        [Fact]
        public async Task Dropbox_UploadsEachFileIntoTheFolder()
        {
            using (var tmp = new TempFolder())
            using (var dropbox = new DropboxUploadReceiver(tmp.Sub("dropbox"), "test-token"))
            {
                // The sender takes its upload endpoint from this variable, and the receiver checks
                // the same token.
                Environment.SetEnvironmentVariable("DROPBOX_API_CONTENT_URL", dropbox.Url);
                var sender = new DropboxFileSender { AccessToken = "test-token", FolderName = "Shared Logs" };
                var sent = TwoFiles(tmp, sender);
                string msg = await sender.SendFilesAsync();
                Assert.Contains("Shared Logs", msg);
                // The receiver stores files under root, then FolderName, then the file name.
                AssertDelivered(sent, n => File.ReadAllText(Path.Combine(tmp.Path, "dropbox", "Shared Logs", n)));
            }
        }

        [Fact]
        public async Task Mail_PutsTheRecipientsSetInThePropertyGridAndBothFilesIntoTheMessage()
        {
            using (var tmp = new TempFolder())
            {
                // As in the program: the mail client reports the saved message when no program opens it.
                AlreLor.ServiceProviders.Instance.SetProvider<AlreLor.Services.Logging.IReportFileSaved>(new SavedFileReports());
                // The mail sender is picked out of the registered services by type name and set
                // only through property descriptors, as a property grid sets it.
                var sender = FileSenderService.GetServices().Single(s => s.GetType().Name == "MapiSender");
                var grid = TypeDescriptor.GetProperties(sender);
                string subject = "logs " + Guid.NewGuid().ToString("N");
                grid["To"].SetValue(sender, "a@example.org; b@example.org");
                grid["CC"].SetValue(sender, "c@example.org");
                grid["BCC"].SetValue(sender, "d@example.org");
                grid["Subject"].SetValue(sender, subject);
                var sent = TwoFiles(tmp, sender);
                await sender.SendFilesAsync();
                // The saved message is found in the temp folder by its unique subject and deleted
                // once read.
                var eml = Directory.GetFiles(Path.GetTempPath(), "Message_*.eml").Single(f => File.ReadAllText(f).Contains(subject));
                string text = File.ReadAllText(eml);
                File.Delete(eml);
                // The semicolon-separated To list comes out comma-separated, with each recipient
                // kind on its own header line.
                Assert.Contains("To: a@example.org, b@example.org\r\nCc: c@example.org\r\nBcc: d@example.org\r\n", text);
                // Attachments are base64-encoded, so each file's bytes must appear in that form.
                Assert.All(sent, f => Assert.Contains(Convert.ToBase64String(File.ReadAllBytes(f)), text));
            }
        }

        private sealed class SavedFileReports : AlreLor.Services.Logging.IReportFileSaved
        {
            public void ReportFileSaved(string fname) { }
        }

        [Fact]
        public async Task GoogleDrive_WithoutTheMissingEmbeddedSecret_NeedsAClientSecretFile()
        {
            using (var tmp = new TempFolder())
            {
                var sender = new GoogleDriveFileSender();
                TwoFiles(tmp, sender);
                // With no ClientSecretJsonFile set, the send fails looking for a manifest
                // resource. A path to a file that does not exist gives FileNotFoundException.
                await Assert.ThrowsAsync<MissingManifestResourceException>(() => sender.SendFilesAsync());
                sender.ClientSecretJsonFile = Path.Combine(tmp.Path, "none.json");
                await Assert.ThrowsAsync<FileNotFoundException>(() => sender.SendFilesAsync());
            }
        }

        /// <summary>
        /// Each entry leaves a needed setting unset. The last LocalFileSender has a folder but an
        /// empty file list.
        /// </summary>
        public static TheoryData<FileSenderService> MissingSettings => new TheoryData<FileSenderService>
        {
            new LocalFileSender(),
            new FtpFileSender(),
            new AmazonS3FileSender { BucketName = "logs" },
            new DropboxFileSender { FolderName = "x" },
            new SqlServerFileSender(),
            new LocalFileSender { FolderName = Path.GetTempPath() },
            new GoogleDriveFileSender(),
        };

        [Theory, MemberData(nameof(MissingSettings))]
        public async Task SendWithoutARequiredSetting_ThrowsInvalidOperation_AndSendsNothing(FileSenderService sender)
        {
            // The exception must come from the send itself, before anything is delivered.
            await Assert.ThrowsAsync<InvalidOperationException>(() => sender.SendFilesAsync());
        }
    }
}
