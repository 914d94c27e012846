// Stand-in for the UltiDev Cassini configuration web service (CassiniConfigurationService.asmx on
// localhost:7756, namespace http://UltiDev.com/CassiniConfiguration/): GetApplicationUrl(Guid) gives
// http://localhost:<port>/ of a registered application (nothing when it is not registered) and
// GetApplicationPort(Guid) its port (0 when not registered), both read from the metabase file on
// every call. A POST to /restart stands in for a restart of the service: for a few seconds after it
// every call is answered 503 Service Unavailable.
// Start: mono Cassini.exe              serves on localhost:7756
//        mono Cassini.exe restart      restarts the running service (RestartCassiniService.bat runs this;
//                                      when none answers, this process becomes the service)
using System;
using System.IO;
using System.Net;
using System.Security;
using System.Text;
using System.Xml;

namespace UltiDev.Cassini.Configuration
{
    public static class ConfigurationService
    {
        const string Ns = "http://UltiDev.com/CassiniConfiguration/";
        const string Prefix = "http://localhost:7756/";
        const int RestartMilliseconds = 6000;
        static DateTime restartedAt = DateTime.MinValue;

        public static int Main(string[] args)
        {
            if (args.Length > 0 && args[0] == "restart")
            {
                try
                {
                    WebRequest request = WebRequest.Create(Prefix + "restart");
                    request.Method = "POST";
                    request.ContentLength = 0;
                    request.GetResponse().Close();
                    Console.WriteLine("Cassini: configuration service restarting");
                    return 0;
                }
                catch (WebException) { Console.WriteLine("Cassini: no service answered, starting it"); }
            }
            Console.WriteLine("Cassini: CassiniConfigurationService.asmx on " + Prefix + ", metabase " + Metabase.FileName);
            HttpListener listener = new HttpListener();
            listener.Prefixes.Add(Prefix);
            listener.Prefixes.Add("http://127.0.0.1:7756/");
            listener.Start();
            while (true)
            {
                HttpListenerContext ctx = listener.GetContext();
                try { Answer(ctx); }
                catch (Exception e) { Console.Error.WriteLine("Cassini: " + e.Message); }
                finally { ctx.Response.Close(); }
            }
        }

        static void Answer(HttpListenerContext ctx)
        {
            if (ctx.Request.HttpMethod == "POST" && ctx.Request.Url.AbsolutePath == "/restart")
            {
                Console.WriteLine("Cassini: restarting");
                restartedAt = DateTime.Now;
                return;
            }
            if ((DateTime.Now - restartedAt).TotalMilliseconds < RestartMilliseconds)
            {
                ctx.Response.StatusCode = 503;
                return;
            }
            string operation = null, result = null, fault = null;
            try
            {
                XmlDocument request = new XmlDocument();
                request.Load(ctx.Request.InputStream);
                XmlElement call = null;
                foreach (XmlNode n in request.GetElementsByTagName("Body", "http://schemas.xmlsoap.org/soap/envelope/")[0].ChildNodes)
                    if (n is XmlElement) { call = (XmlElement)n; break; }
                operation = call.LocalName;
                Guid id = new Guid(call.GetElementsByTagName("applicationID", Ns)[0].InnerText);
                ApplicationEntry app = Metabase.Load().FindApplication(id);
                if (operation == "GetApplicationUrl")
                    result = app == null ? null : app.Url;
                else if (operation == "GetApplicationPort")
                    result = app == null ? "0" : app.Port.ToString();
                else
                    fault = "Unknown operation " + operation;
            }
            catch (Exception e) { fault = e.Message; }

            StringBuilder body = new StringBuilder("<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\"><soap:Body>");
            if (fault != null)
                body.Append("<soap:Fault><faultcode>soap:Server</faultcode><faultstring>" + SecurityElement.Escape(fault) + "</faultstring></soap:Fault>");
            else
            {
                body.Append("<" + operation + "Response xmlns=\"" + Ns + "\">");
                if (result != null)
                    body.Append("<" + operation + "Result>" + SecurityElement.Escape(result) + "</" + operation + "Result>");
                body.Append("</" + operation + "Response>");
            }
            body.Append("</soap:Body></soap:Envelope>");
            byte[] bytes = Encoding.UTF8.GetBytes(body.ToString());
            ctx.Response.StatusCode = fault == null ? 200 : 500;
            ctx.Response.ContentType = "text/xml; charset=utf-8";
            ctx.Response.ContentLength64 = bytes.Length;
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
        }
    }
}
