// Stand-in for Dropbox.Api's DropboxClient: holds the access token and the upload address (setting DROPBOX_API_CONTENT_URL, environment or appSettings; no default).
using System;
using System.Configuration;
using System.Net.Http;
using Dropbox.Api.Files;

namespace Dropbox.Api
{
    public sealed class DropboxClient : IDisposable
    {
        public const string ContentUrlSetting = "DROPBOX_API_CONTENT_URL";

        private readonly HttpClient http = new HttpClient();

        public DropboxClient(string oauth2AccessToken)
        {
            if (string.IsNullOrWhiteSpace(oauth2AccessToken))
                throw new ArgumentException("An access token is required.", nameof(oauth2AccessToken));
            // Dropbox.Api's own client talks to fixed Dropbox hosts; this stub instead needs the
            // upload address from this setting and throws when it is not set.
            string baseUrl = Environment.GetEnvironmentVariable(ContentUrlSetting);
            if (string.IsNullOrWhiteSpace(baseUrl))
                baseUrl = ConfigurationManager.AppSettings[ContentUrlSetting];
            if (string.IsNullOrWhiteSpace(baseUrl))
                throw new InvalidOperationException("No Dropbox upload address is set: give it in the " + ContentUrlSetting + " environment variable or appSettings key.");
            http.BaseAddress = new Uri(baseUrl.TrimEnd('/') + "/");
            http.DefaultRequestHeaders.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", oauth2AccessToken);
            Files = new FilesUserRoutes(http);
        }

        public FilesUserRoutes Files { get; }

        public void Dispose() => http.Dispose();
    }
}
