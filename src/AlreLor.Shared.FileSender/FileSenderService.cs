using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading.Tasks;

namespace AlreLor.Shared.FileSender
{
    public abstract class FileSenderService
    {
        protected FileSenderService()
        {
        }

        private static List<FileSenderService> m_GetServices;

        public static List<FileSenderService> GetServices()
        {
            if (m_GetServices == null)
            {
                m_GetServices = new List<FileSenderService>();
                m_GetServices.Add(new GoogleDriveFileSender());
                m_GetServices.Add(new MapiSender());
                m_GetServices.Add(new FtpFileSender());
                m_GetServices.Add(new DropboxFileSender());
                m_GetServices.Add(new LocalFileSender());
                m_GetServices.Add(new AmazonS3FileSender());
                m_GetServices.Add(new SqlServerFileSender());
            }
            return m_GetServices;
        }

        [Browsable(false), Description("The collection that contains the local file paths to upload.")]
        public List<string> Files { get; } = new List<string>();

        /// <summary>
        /// Gets or sets the name of the file sender service.
        /// </summary>
        [Description("The name of the file sender service."), ReadOnly(true), Category("Info")]
        public string ServiceName { get; set; }

        /// <summary>
        /// When implemented in a derived class, sends the files collection in this instance to the destination/service.
        /// </summary>
        /// <returns>A message to show in UI</returns>
        /// <exception cref="InvalidOperationException">The service does not have required settings.</exception>
        public abstract Task<string> SendFilesAsync();


    }
}
