/*
 * Local servers and folders for the sender tests to deliver to: a temp folder of files, a server
 * process on a free loopback port, and an in-process HTTP listener that takes Dropbox-style
 * uploads. Each one removes what it started when disposed. The server constructors return only
 * once their endpoint is listening.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Web.Script.Serialization;

namespace AlreLor.Shared.FileSender.Tests
{
    /// <summary>A fresh folder under the temp path with two small files to send; deleted on dispose.</summary>
    public sealed class TempFolder : IDisposable
    {
        public string Path { get; } = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "fs-" + Guid.NewGuid().ToString("N"));

        public TempFolder() { Directory.CreateDirectory(Path); }

        /// <summary>
        /// Creates the subfolder when needed and returns its full path; the same name gives the
        /// same folder again.
        /// </summary>
        public string Sub(string name) => Directory.CreateDirectory(System.IO.Path.Combine(Path, name)).FullName;

        /// <summary>
        /// Every file goes into the "out" subfolder, so files to send never sit inside a
        /// destination folder such as ftproot.
        /// </summary>
        public string File(string name, string text)
        {
            var p = System.IO.Path.Combine(Sub("out"), name);
            System.IO.File.WriteAllText(p, text);
            return p;
        }

        public void Dispose()
        {
            // Delete errors are ignored, so a file still in use does not fail the test at dispose.
            try { Directory.Delete(Path, true); } catch { }
        }
    }

    /// <summary>A server program started on 127.0.0.1 for one test and killed on dispose.</summary>
    public sealed class LocalServer : IDisposable
    {
        private readonly Process process;
        public int Port { get; }

        public LocalServer(string fileName, Func<int, string> arguments)
        {
            Port = FreePort();
            // arguments gets the chosen port and builds the command line around it.
            var psi = new ProcessStartInfo(fileName, arguments(Port)) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
            process = Process.Start(psi);
            // Both redirected streams are read and discarded, so a full pipe cannot stall the
            // child process.
            process.OutputDataReceived += (s, e) => { };
            process.ErrorDataReceived += (s, e) => { };
            process.BeginOutputReadLine();
            process.BeginErrorReadLine();
            // Polls every 200 ms for up to 30 s. After the deadline the exception filter stops
            // matching and the SocketException escapes. If the process exits early, the wait ends
            // with its exit code.
            var until = DateTime.UtcNow.AddSeconds(30);
            while (true)
            {
                if (process.HasExited) throw new InvalidOperationException(fileName + " exited with code " + process.ExitCode);
                try { using (var c = new TcpClient()) { c.Connect(IPAddress.Loopback, Port); return; } }
                catch (SocketException) when (DateTime.UtcNow < until) { Thread.Sleep(200); }
            }
        }

        /// <summary>Debian's python3-pyftpdlib: a writable FTP root for user/pass.</summary>
        public static LocalServer Ftp(string root) =>
            new LocalServer("/usr/bin/python3", p => $"-m pyftpdlib -i 127.0.0.1 -p {p} -w -d \"{root}\" -u user -P pass");

        /// <summary>
        /// npm @20minutes/s3rver 5.0.0 (the s3rver fork that decodes the SDK's aws-chunked uploads) from S3RVER_MODULE,
        /// else /tmp/s3rver/node_modules/@20minutes/s3rver; one bucket; credentials S3RVER/S3RVER.
        /// </summary>
        public static LocalServer S3(string root, string bucket) =>
            new LocalServer("node", p => "-e \"const S=require(process.argv[1]);new S({address:'127.0.0.1',port:+process.argv[2],directory:process.argv[3],silent:true,configureBuckets:[{name:process.argv[4]}]}).run()\" "
                + $"\"{Environment.GetEnvironmentVariable("S3RVER_MODULE") ?? "/tmp/s3rver/node_modules/@20minutes/s3rver"}\" {p} \"{root}\" {bucket}");

        /// <summary>
        /// Binding port 0 lets the OS choose a free loopback port, which is released again. Another
        /// process can take it before the server binds.
        /// </summary>
        public static int FreePort()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        public void Dispose()
        {
            // Errors are ignored, for example when the process exits between the check and the
            // kill.
            try { if (!process.HasExited) { process.Kill(); process.WaitForExit(5000); } } catch { }
            process.Dispose();
        }
    }

    /// <summary>
    /// Local replacement of the Dropbox upload endpoint: POST /2/files/upload with a Bearer token and the
    /// Dropbox-API-Arg header; stores the body under Root + path ("add" refuses an existing file with 409).
    /// </summary>
    public sealed class DropboxUploadReceiver : IDisposable
    {
        private readonly HttpListener listener = new HttpListener();
        private readonly string root, token;
        public string Url { get; }

        public DropboxUploadReceiver(string root, string token)
        {
            this.root = root; this.token = token;
            Url = "http://127.0.0.1:" + LocalServer.FreePort() + "/";
            listener.Prefixes.Add(Url);
            listener.Start();
            // Serving starts on a background thread inside the constructor, so Url can be used
            // right away.
            new Thread(Serve) { IsBackground = true }.Start();
        }

        /// <summary>
        /// Handles one request at a time until Stop makes GetContext throw, which ends the thread.
        /// A handler failure becomes a 500, and every response is closed.
        /// </summary>
        private void Serve()
        {
            while (listener.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = listener.GetContext(); } catch { return; }
                try { Handle(ctx); } catch { ctx.Response.StatusCode = 500; }
                ctx.Response.Close();
            }
        }

        private void Handle(HttpListenerContext ctx)
        {
            var req = ctx.Request;
            // Checks run in order: method and path (404), token (401), then the JSON argument
            // header. The leading slash is trimmed from the path, so "/Shared Logs/a.csv" is
            // stored under root/Shared Logs/a.csv.
            if (req.HttpMethod != "POST" || req.Url.AbsolutePath != "/2/files/upload") { ctx.Response.StatusCode = 404; return; }
            if (req.Headers["Authorization"] != "Bearer " + token) { ctx.Response.StatusCode = 401; return; }
            var arg = new JavaScriptSerializer().Deserialize<Dictionary<string, object>>(req.Headers["Dropbox-API-Arg"]);
            string target = Path.Combine(root, ((string)arg["path"]).TrimStart('/'));
            // Only mode "add" refuses an existing file; any other mode overwrites it through
            // File.Create.
            if ((string)arg["mode"] == "add" && File.Exists(target)) { ctx.Response.StatusCode = 409; return; }
            Directory.CreateDirectory(Path.GetDirectoryName(target));
            using (var f = File.Create(target)) req.InputStream.CopyTo(f);
            // The reply is JSON holding the stored file's name and the requested path as
            // path_display.
            var answer = System.Text.Encoding.UTF8.GetBytes(new JavaScriptSerializer().Serialize(new { name = Path.GetFileName(target), path_display = arg["path"] }));
            ctx.Response.ContentType = "application/json";
            ctx.Response.OutputStream.Write(answer, 0, answer.Length);
        }

        public void Dispose() { try { listener.Stop(); listener.Close(); } catch { } }
    }
}
