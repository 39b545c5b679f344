/*
 * Passes the Files list as attachments to the default MAPI email client, together with the
 * configured recipients, subject and body. SendFilesAsync builds the message on the calling thread
 * and shows the client's compose window. It then returns a task that only yields a fixed notice.
 * That task does not report whether the user actually sent or cancelled the email.
 */
using AlreLor.WinForms.Mail;
using System;
using System.ComponentModel;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
namespace AlreLor.Shared.FileSender
{
    internal class MapiSender : FileSenderService
    {
        public MapiSender()
        {
            ServiceName = "Email (using default MAPI Client)";
        }

        [Description("Recipient emails separated by , or  ; (comma or semicolon)"), Category("Common options")]
        public string To { get; set; }
        [Description("Email subject"), Category("Common options")]
        public string Subject { get; set; }
        [Description("CC emails separated by , or  ; (comma or semicolon)"), Category("More options")]
        public string CC { get; set; }
        [Description("BCC emails separated by , or  ; (comma or semicolon)"), Category("More options")]
        public string BCC { get; set; }
        [Description("Email body"), Category("More options")]
        public string Body { get; set; }
        public IntPtr windowHandle = IntPtr.Zero;
        protected void SendViaMAPI(string[] files, IntPtr windowHandle)
        {
            // The factory supplies the client. This method only fills in the Email options and
            // asks the client to display them.
            IEmailClient iMapiClient = new EmailClientFactory().CreateEmailClient();
            Email opts = new Email();
            opts.Subject = this.Subject;
            opts.Body = this.Body;
            opts.AddTo(this.To);
            opts.AddCC(this.CC);
            opts.AddBCC(this.BCC);
            // A null or empty array adds no attachments, and the email is still shown.
            if (files != null && files.Length > 0)
            {
                foreach (string filePath in files)
                {
                    opts.AddAttachmet(filePath);
                }
            }

            // The method shows the message to the user rather than sending it, so the outcome
            // depends on the user's action in the mail client.
            iMapiClient.ShowEmailClient(opts);




        }
        /// <summary>
        /// The method returns a "Sent to:" line joined with "; " and then the subject. Any
        /// exception is swallowed, and the text built so far is returned, which may be empty.
        /// </summary>
        protected string GetFinalSubject(Email options)
        {
            StringBuilder sb = new StringBuilder();
            try
            {
                sb.AppendLine("Sent to: " + string.Join("; ", options.To.ToArray()));
                sb.AppendLine(options.Subject);
            }
            catch
            {
            }
            return sb.ToString();
        }


        /// <summary>
        /// The Files list is not checked here, so an empty list opens an email with no attachments.
        /// </summary>
        public override Task<string> SendFilesAsync()
        {
            SendViaMAPI(this.Files.ToArray(), windowHandle);
            // The task is created unstarted and then started on the default scheduler. Awaiting it
            // only yields the fixed notice.
            var result = new Task<string>(() =>
            {
                return "Your email was sent with attached files using your default Messaging API (MAPI) client.\r\nNOTE: the message might not be sent if you clicked Cancel or you have any troubles with your email client settings";
            }
            );
            result.Start();
            return result;
        }

    }
}
