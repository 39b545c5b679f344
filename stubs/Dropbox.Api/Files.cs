// Stand-in for Dropbox.Api.Files: the upload route (POST 2/files/upload with the Dropbox-API-Arg header) and WriteMode.
using System;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Net.Http;
using System.Threading.Tasks;

namespace Dropbox.Api.Files
{
    public sealed class FilesUserRoutes
    {
        private readonly HttpClient http;

        internal FilesUserRoutes(HttpClient http) { this.http = http; }

        /// <summary>Uploads <paramref name="body"/> to <paramref name="path"/>; returns the server's JSON answer.</summary>
        public async Task<string> UploadAsync(string path, WriteMode mode = null, Stream body = null)
        {
            // Dropbox.Api's UploadAsync takes more options, returns FileMetadata and throws
            // ApiException<UploadError> when an upload fails; this stub returns the server's raw
            // JSON text and throws HttpRequestException instead.
            var content = new StreamContent(body ?? Stream.Null);
            content.Headers.ContentType = new System.Net.Http.Headers.MediaTypeHeaderValue("application/octet-stream");
            var request = new HttpRequestMessage(HttpMethod.Post, "2/files/upload") { Content = content };
            request.Headers.TryAddWithoutValidation("Dropbox-API-Arg", "{\"path\":" + JsonString(path) + ",\"mode\":\"" + (mode ?? WriteMode.Add).Tag
                + "\"}");
            using (var response = await http.SendAsync(request).ConfigureAwait(false))
            {
                string answer = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                if (!response.IsSuccessStatusCode)
                    throw new HttpRequestException("Dropbox upload of " + path + " failed: " + (int)response.StatusCode + " " + answer);
                return answer;
            }
        }

        // Header values must be ASCII: other characters go as \uXXXX escapes.
        private static string JsonString(string s)
        {
            var sb = new System.Text.StringBuilder("\"");
            foreach (char c in s)
            {
                if (c == '"' || c == '\\') sb.Append('\\').Append(c);
                else if (c < 0x20 || c > 0x7e) sb.Append("\\u").Append(((int)c).ToString("x4"));
                else sb.Append(c);
            }
            return sb.Append('"').ToString();
        }
    }

    /// <summary>What to do when a file already exists at the path: add (fail on conflict) or overwrite.</summary>
    [TypeConverter(typeof(WriteModeConverter))]
    public sealed class WriteMode
    {
        /// <summary>
        /// In Dropbox.Api these modes are nested subclasses reached through their Instance fields,
        /// and there is also an Update mode; this stub has only these two static fields of one
        /// class.
        /// </summary>
        public static readonly WriteMode Add = new WriteMode("add");
        public static readonly WriteMode Overwrite = new WriteMode("overwrite");

        private WriteMode(string tag) { Tag = tag; }

        public string Tag { get; }

        public override string ToString() => Tag;

        private sealed class WriteModeConverter : TypeConverter
        {
            public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType) => sourceType == typeof(string) || base.CanConvertFrom(context, sourceType);

            public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
            {
                string s = (value as string)?.Trim();
                if (string.IsNullOrEmpty(s)) return null;
                if (string.Equals(s, Add.Tag, StringComparison.OrdinalIgnoreCase)) return Add;
                if (string.Equals(s, Overwrite.Tag, StringComparison.OrdinalIgnoreCase)) return Overwrite;
                return base.ConvertFrom(context, culture, value);
            }

            public override bool GetStandardValuesSupported(ITypeDescriptorContext context) => true;

            public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context) => new StandardValuesCollection(new[] { Add, Overwrite });
        }
    }
}
