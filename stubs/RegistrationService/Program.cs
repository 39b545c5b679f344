// Stand-in for the product registration web service (ProductRegistration.asmx, SOAP 1.1): it answers CheckOrder and Uninstall on 127.0.0.1 and always refuses.
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml.Linq;

namespace RegistrationService
{
    public static class Program
    {
        const string SoapNs = "http://schemas.xmlsoap.org/soap/envelope/";
        const string ServiceNs = "http://tempuri.org/";
        public const string Refusal = "REFUSED: this registration service accepts no order or license code.";

        // Usage: RegistrationService.exe [port]   (default 8733); serves http://127.0.0.1:<port>/ (any path) until the process is ended.
        public static int Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 8733;
            var listener = new HttpListener();
            listener.Prefixes.Add($"http://127.0.0.1:{port}/");
            listener.Start();
            Console.WriteLine($"Listening on http://127.0.0.1:{port}/");
            Console.Out.Flush();
            while (listener.IsListening)
            {
                var ctx = listener.GetContext();
                try { Answer(ctx); }
                catch (Exception ex) { Console.WriteLine("Error: " + ex.Message); }
                finally { ctx.Response.Close(); }
                Console.Out.Flush();
            }
            return 0;
        }

        static void Answer(HttpListenerContext ctx)
        {
            string body;
            using (var r = new StreamReader(ctx.Request.InputStream, Encoding.UTF8)) body = r.ReadToEnd();
            XElement call = null;
            try { call = XDocument.Parse(body).Root?.Element(XName.Get("Body", SoapNs))?.Elements().FirstOrDefault(); }
            catch (Exception) { }
            string action = call?.Name.LocalName ?? (ctx.Request.Headers["SOAPAction"] ?? "").Trim('"').Split('/').Last();
            string Arg(string name) => call?.Elements().FirstOrDefault(e => e.Name.LocalName == name)?.Value ?? "";
            Console.WriteLine($"{action} ApplicationCode={Arg("ApplicationCode")} Version={Arg("Version")} OrderID={Arg("OrderID")} RegCode={Arg("RegCode")} UserName={Arg("UserName")} CompanyName={Arg("CompanyName")}");

            XElement result;
            if (action == "CheckOrder" || action == "Uninstall")
            {
                result = new XElement(XName.Get(action + "Response", ServiceNs),
                    new XElement(XName.Get(action + "Result", ServiceNs), Refusal));
                Console.WriteLine($"{action} -> {Refusal}");
            }
            else
            {
                ctx.Response.StatusCode = 500;
                result = new XElement(XName.Get("Fault", SoapNs),
                    new XElement("faultcode", "soap:Client"),
                    new XElement("faultstring", $"Unknown operation '{action}'."));
            }
            var doc = new XDocument(new XElement(XName.Get("Envelope", SoapNs), new XAttribute(XNamespace.Xmlns + "soap", SoapNs),
                new XElement(XName.Get("Body", SoapNs), result)));
            var bytes = new UTF8Encoding(false).GetBytes(doc.ToString(SaveOptions.DisableFormatting));
            ctx.Response.ContentType = "text/xml; charset=utf-8";
            ctx.Response.ContentLength64 = bytes.Length;
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
        }
    }
}
