/*
 * Uploads every path in the inherited Files list to Google Drive through an interactive OAuth 2
 * user authorization. The client secret comes from the embedded encrypted resource, or from a JSON
 * file when ClientSecretJsonFile is set. One DriveService uploads the files in turn, optionally
 * under ParentFolderId. After each upload the method can add reader permissions for anyone or for
 * listed emails. It returns a text report with each file's view and download links.
 */
using Google.Apis.Auth.OAuth2;
using Google.Apis.Drive.v3;
using Google.Apis.Drive.v3.Data;
using Google.Apis.Services;
using Google.Apis.Upload;
using Google.Apis.Util.Store;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using File = System.IO.File;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace AlreLor.Shared.FileSender
{
    public class GoogleDriveFileSender : FileSenderService
    {
        public GoogleDriveFileSender()
        {
            ServiceName = "Google Drive";
        }

        /// <summary>
        /// When this is blank or whitespace, SendFilesAsync uses the decrypted embedded client
        /// secret instead of reading a file.
        /// </summary>
        [Description("For advanced users: the path to the client secret file if you have your own. Leave blank to use AlreLor Software application."), Category("Advanced")]
        public string ClientSecretJsonFile { get; set; }

        /// <summary>
        /// Only an exact empty string skips the parent. Any other value is sent as the single
        /// parent folder ID.
        /// </summary>
        [Description("Parent Folder ID. Leave empty to send to root folder of Google Drive. Get the parent folder ID from the Folder URL"), Category("Google Drive Options")]
        public string ParentFolderId { get; set; } = "";

        [Description("Anyone can access and download the uploaded file(s)"), Category("Google Drive Options")]
        public bool AnyoneCanRead { get; set; }

        /// <summary>
        /// Split on both commas and semicolons, and ignored whenever AnyoneCanRead is true.
        /// </summary>
        [Description("Enter the comma separated list of emails of which users that can access and download the uploaded file(s)."), Category("Google Drive Options")]
        public string Readers { get; set; } = "";

        public override async Task<string> SendFilesAsync()
        {
            // This is checked before authorization, so an empty list never opens the browser
            // consent flow.
            if (this.Files.Count == 0)
                throw new InvalidOperationException("No files specified.");
            UserCredential credential;
            if (string.IsNullOrWhiteSpace(ClientSecretJsonFile))
            {
                using (var stream = Helpers.GetEncryptedResourceStream("client_secret.apps.googleusercontent.com.json"))
                {
                    // The broker stores the token under the key "user" in its default data store,
                    // so later runs can reuse it instead of asking for consent again.
                    credential = await GoogleWebAuthorizationBroker.AuthorizeAsync(
                     GoogleClientSecrets.Load(stream).Secrets,
                     Scopes,
                     "user",
                     CancellationToken.None);
                }
            }
            else
            {
                // A set path that does not exist fails here with FileNotFoundException rather than
                // inside the secrets loader.
                if (!File.Exists(ClientSecretJsonFile))
                    throw new FileNotFoundException("Client Secret Json file not found.");
                using (var stream = File.OpenRead(ClientSecretJsonFile))
                {
                    credential = await GoogleWebAuthorizationBroker.AuthorizeAsync(
                        GoogleClientSecrets.Load(stream).Secrets, Scopes, "user", CancellationToken.None);
                }
            }
            StringBuilder sb = new StringBuilder();
            // The credential serves as the HTTP initializer, so every Drive request is authorized
            // with the user's token and refreshes it when needed.
            using (var service = new DriveService(new BaseClientService.Initializer()
            {
                HttpClientInitializer = credential,
                ApplicationName = "AlreLor File Sharing"

            }))
            {
                foreach (var item in this.Files)
                {
                    using (FileStream fileStream = File.OpenRead(item))
                    {

                        Google.Apis.Drive.v3.Data.File fileMetaData = new Google.Apis.Drive.v3.Data.File()
                        {
                            Name = Path.GetFileName(item),
                            Description = "Uploaded by a AlreLor Software product (www.alrelor.com)",
                        };
                        if (this.ParentFolderId != "")
                        {

                            fileMetaData.Parents = new List<string>();
                            fileMetaData.Parents.Add(this.ParentFolderId);
                        }
                        // Every upload is labelled as generic binary, whatever the file's real
                        // type.
                        FilesResource.CreateMediaUpload insert = service.Files.Create(fileMetaData, fileStream, "application/octet-stream");
                        // Without these fields, ResponseBody would lack the links and ID used
                        // below for the report and the permissions.
                        insert.Fields = "id, name, webViewLink, webContentLink, shared";
                        // UploadAsync reports failure through the returned progress instead of
                        // throwing, which is why its Exception is checked next.
                        var progress = await insert.UploadAsync();
                        if (progress.Exception != null)
                        {
                            // Rethrowing stops the remaining files. Files uploaded earlier stay in
                            // Drive, and their report text is lost.
                            throw progress.Exception;
                        }
                        sb.Append("FILE '").Append(insert.ResponseBody.Name).AppendLine("' UPLOADED SUCCESSFULLY:");
                        // AppendLine writes the label and a line break, then Append puts the link
                        // on the next line. The following AppendLine ends that line.
                        sb.AppendLine("Web View Link: ").Append(insert.ResponseBody.WebViewLink);
                        sb.AppendLine();
                        sb.AppendLine("Web Download Link: ").Append(insert.ResponseBody.WebContentLink);
                        sb.AppendLine();
                        sb.AppendLine();
                        // Public read access takes precedence, so Readers is never applied when
                        // this is set.
                        if (this.AnyoneCanRead)
                        {
                            var anyonePermission = new Google.Apis.Drive.v3.Data.Permission();
                            anyonePermission.Type = "anyone";
                            anyonePermission.Role = "reader";
                            await service.Permissions.Create(anyonePermission, insert.ResponseBody.Id).ExecuteAsync();
                        }
                        else if (!string.IsNullOrWhiteSpace(this.Readers))
                        {
                            string[] readers = this.Readers.Split(new char[] { ',', ';' });
                            foreach (var reader in readers)
                            {
                                var readerPermission = new Google.Apis.Drive.v3.Data.Permission();
                                readerPermission.EmailAddress = reader.Trim();
                                readerPermission.Type = "user";
                                readerPermission.Role = "reader";
                                await service.Permissions.Create(readerPermission, insert.ResponseBody.Id).ExecuteAsync();
                            }
                        }

                    }
                }
            }
            // The report holds one block per uploaded file, in the order of the Files list.
            return sb.ToString();
        }
        /// <summary>
        /// The drive.file scope restricts access to files this application creates or opens, not
        /// the user's whole Drive.
        /// </summary>
        private static string[] Scopes = { DriveService.Scope.DriveFile };
    }
}
