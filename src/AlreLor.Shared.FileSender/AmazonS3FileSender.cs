/*
 * Uploads every path in the inherited Files list to one Amazon S3 bucket, storing each object
 * under the configured key prefix followed by the file's own name. SendFilesAsync checks the
 * bucket, the prefix and the file count, then uploads the files one after another on a thread-pool
 * task using a single client fixed to the US East 1 region. Each object's content type is sniffed
 * from the file's first bytes by NativeMethods.GetMimeFromFile. The result is a fixed message that
 * names the bucket.
 */
using Amazon;
using Amazon.S3;
using Amazon.S3.Model;
using System;
using System.ComponentModel;
using System.Threading.Tasks;

namespace AlreLor.Shared.FileSender
{
    public class AmazonS3FileSender : FileSenderService
    {
        public AmazonS3FileSender()
        {
            ServiceName = "Amazon S3 (Beta)";
        }

        [Description("The name of the bucket to contain the object.")]
        public string BucketName { get; set; }
        [Description("The key prefix (folder) used to identify the objects in S3: each file is stored under it by its name.")]
        public string Key { get; set; }

        public override async Task<string> SendFilesAsync()
        {
            // These checks run before any client is created, so missing settings fail without any
            // network call.
            if (string.IsNullOrWhiteSpace(BucketName))
                throw new InvalidOperationException("No bucket name specified.");
            if (string.IsNullOrWhiteSpace(Key))
                throw new InvalidOperationException("No key specified.");
            if (this.Files.Count == 0)
                throw new InvalidOperationException("No files specified.");
            await Task.Run(async () =>
            {

                using (AmazonS3Client S3Client = new AmazonS3Client(RegionEndpoint.USEast1))
                {

                    foreach (var item in this.Files)
                    {

                        // Trailing slashes are trimmed from the prefix before one is added, so
                        // prefix "docs/" or "docs" with file "C:\a\r.pdf" both give key
                        // "docs/r.pdf".
                        PutObjectRequest objSomeObjectRequest = new PutObjectRequest()
                        {
                            BucketName = this.BucketName,
                            Key = this.Key.TrimEnd('/') + "/" + System.IO.Path.GetFileName(item),
                            FilePath = item,
                            ContentType = NativeMethods.GetMimeFromFile(item)
                        };
                        // Uploads are awaited in sequence, so a failure stops the loop and leaves
                        // the objects already uploaded in the bucket.
                        await S3Client.PutObjectAsync(objSomeObjectRequest);

                    }
                }
            });
            return "Files are sent to Amazon S3 bucket: \r\n" + BucketName + "\r\n\r\nBETA: this feature is in beta test, so please report any problems to the developer. We are sorry if it didn't worked properly.";
        }
    }
}
