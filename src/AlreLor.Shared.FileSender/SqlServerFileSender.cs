/*
 * Stores every path in the inherited Files list as a row in a database table through OLE DB, using
 * a configurable INSERT command. SendFilesAsync checks the connection string, the command and the
 * file count, then opens one connection for all files. Each file's creation time, name, full path
 * and whole contents are bound as four parameters and inserted with its own command. The result is
 * a message that quotes the command used.
 */
using System;
using System.ComponentModel;
using System.Data.OleDb;
using System.IO;
using System.Threading.Tasks;

namespace AlreLor.Shared.FileSender
{
    public class SqlServerFileSender : FileSenderService
    {

        public SqlServerFileSender()
        {
            ServiceName = "OLEDB Database Server BLOB (Beta)";
        }
        [Description("The connection string to the database.")]
        public string OleDbConnectionString { get; set; }
        [Description("The actual INSERT command")]
        public string InsertCommand { get; set; } = "INSERT INTO FilesTable (FileDate, FileName, FilePath, FileContent) VALUES (@FileDate, @FileName, @FilePath, @FileContent)";

        public override async Task<string> SendFilesAsync()
        {
            if (string.IsNullOrWhiteSpace(this.OleDbConnectionString))
                throw new InvalidOperationException("No connection string specified.");
            if (string.IsNullOrWhiteSpace(this.InsertCommand))
                throw new InvalidOperationException("No insert command specified.");
            if (Files.Count == 0)
                throw new InvalidOperationException("No files specified.");
            // One connection serves every insert, and it is closed when the block ends, including
            // after a failed insert.
            using (OleDbConnection connection = new OleDbConnection(this.OleDbConnectionString))
            {
                await connection.OpenAsync();
                foreach (var item in Files)
                {
                    // The stored date is the file's creation time on the local disk, not the time
                    // of the upload.
                    DateTime DateTimeParameter = File.GetCreationTime(item);
                    string FileNameParameter = Path.GetFileName(item);
                    // The entire file is read into memory before the insert, so memory use grows
                    // with the file's size.
                    byte[] FileContent = File.ReadAllBytes(item);
                    // Create the command and set its properties.
                    using (OleDbCommand command = new OleDbCommand(this.InsertCommand, connection))
                    {

                        // Add the parameters for the INSERT command.
                        command.Parameters.Add("@FileDate", OleDbType.Date).Value = DateTimeParameter;
                        // OleDbCommand binds parameters by position, not by name, so the command's
                        // placeholders must appear in this order: date, name, path, content.
                        command.Parameters.Add("@FileName", OleDbType.VarChar).Value = FileNameParameter;
                        command.Parameters.Add("@FilePath", OleDbType.VarChar).Value = item;
                        command.Parameters.Add("@FileContent", OleDbType.LongVarBinary).Value = FileContent;

                        // Each row is inserted on its own with no transaction, so rows inserted
                        // before a failure remain in the table.
                        await command.ExecuteNonQueryAsync();

                    }
                }
            }
            // The returned message includes the full INSERT text that was used.
            return $"Files are saved into database table using this command:\r\n{this.InsertCommand}\r\n\r\nBETA: this feature is in beta test, so please report any problems to the developer. We are sorry if it didn't worked properly.";
        }

    }
}
