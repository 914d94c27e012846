// Stand-in for the vendor's licence activation server, which the licence form of the tray program
// (013, CherryTomato_Server.MainForm) asks to activate a licence: POST /activate with the form
// fields name, key and firstStart. This stand-in has issued no licence, so it refuses every
// activation; it answers one line, "REFUSED <reason>", with the reason taken from the request,
// and appends every request and its answer to its log file.
// Start: mono LicenseServer.exe [port] [log file]     (port 10129 by default)
using System;
using System.Collections.Specialized;
using System.IO;
using System.Net;
using System.Text;
using System.Web;

namespace LicenseServer
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 10129;
            string log = args.Length > 1 ? args[1] : "license-requests.log";
            HttpListener listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            Console.WriteLine("Licence server stand-in on port " + port + ", log " + log);
            while (true)
            {
                HttpListenerContext c = listener.GetContext();
                string answer;
                int status = 200;
                if (c.Request.HttpMethod != "POST" || c.Request.Url.AbsolutePath.TrimEnd('/') != "/activate")
                {
                    status = 404;
                    answer = "REFUSED unknown request " + c.Request.HttpMethod + " " + c.Request.Url.AbsolutePath;
                }
                else
                {
                    string body;
                    using (StreamReader r = new StreamReader(c.Request.InputStream, Encoding.UTF8))
                        body = r.ReadToEnd();
                    NameValueCollection form = HttpUtility.ParseQueryString(body);
                    answer = Refusal(form["name"], form["key"]);
                    File.AppendAllText(log, DateTime.Now.ToString("s") + "|" + form["name"] + "|" + form["key"] + "|"
                        + form["firstStart"] + "|" + answer + Environment.NewLine);
                }
                byte[] bytes = Encoding.UTF8.GetBytes(answer + "\n");
                c.Response.StatusCode = status;
                c.Response.ContentType = "text/plain; charset=utf-8";
                c.Response.OutputStream.Write(bytes, 0, bytes.Length);
                c.Response.Close();
            }
        }

        /// <summary>No licence has been issued here, so every request gets a refusal that says why.</summary>
        static string Refusal(string name, string key)
        {
            if (string.IsNullOrEmpty(name) || string.IsNullOrEmpty(key))
                return "REFUSED a licensee name and a licence key are both needed";
            return "REFUSED no licence has been issued to \"" + name + "\" with the key \"" + key + "\"";
        }
    }
}
