// Stand-in for the local "Ralvavan WebServices" SOAP service (Service.asmx on localhost:10123,
// namespace http://tempuri.org/, operations About and ElveTia) that the programs ask which
// database engines this computer has. Its clients are 003_PSImport/src/enumDb/enumDb.vb and
// Ralvavan.WebServices.RalvavanTypes (012). It answers from its settings file, read again on
// every call: one line per engine, fields separated by '|':
//     Engine|Prefix|Site|Connection
// (Engine sql2000, sql2005 or vistadb; Connection is the rest of the line; '#' starts a comment).
// Start: mono EnumDb.exe <settings file> [port]
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Net;
using System.Text;
using System.Xml;

namespace EnumDb
{
    public static class Service
    {
        const string Tempuri = "http://tempuri.org/";
        const string SoapNs = "http://schemas.xmlsoap.org/soap/envelope/";
        static string settingsFile;

        public static int Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.Error.WriteLine("usage: EnumDb.exe <settings file> [port]");
                return 2;
            }
            settingsFile = Path.GetFullPath(args[0]);
            int port = args.Length > 1 ? int.Parse(args[1]) : 10123;
            HttpListener listener = new HttpListener();
            listener.Prefixes.Add("http://localhost:" + port + "/");
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            Console.WriteLine("EnumDb: Service.asmx on localhost:" + port + ", settings " + settingsFile);
            while (true)
            {
                HttpListenerContext ctx = listener.GetContext();
                try { Answer(ctx); }
                catch (Exception e) { Console.Error.WriteLine("EnumDb: " + e.Message); }
                finally { ctx.Response.Close(); }
            }
        }

        static void Answer(HttpListenerContext ctx)
        {
            string operation = null;
            if (ctx.Request.HttpMethod == "POST")
            {
                XmlDocument request = new XmlDocument();
                request.Load(ctx.Request.InputStream);
                XmlNamespaceManager ns = new XmlNamespaceManager(request.NameTable);
                ns.AddNamespace("soap", SoapNs);
                XmlNode body = request.SelectSingleNode("/soap:Envelope/soap:Body", ns);
                if (body != null)
                    foreach (XmlNode call in body.ChildNodes)
                        if (call is XmlElement && call.NamespaceURI == Tempuri)
                        {
                            operation = call.LocalName;
                            break;
                        }
            }
            Console.WriteLine("EnumDb: " + ctx.Request.HttpMethod + " " + ctx.Request.Url.AbsolutePath + " " + operation);

            MemoryStream buffer = new MemoryStream();
            XmlWriterSettings ws = new XmlWriterSettings();
            ws.Encoding = new UTF8Encoding(false);
            using (XmlWriter w = XmlWriter.Create(buffer, ws))
            {
                w.WriteStartDocument();
                w.WriteStartElement("soap", "Envelope", SoapNs);
                w.WriteAttributeString("xmlns", "xsi", null, "http://www.w3.org/2001/XMLSchema-instance");
                w.WriteAttributeString("xmlns", "xsd", null, "http://www.w3.org/2001/XMLSchema");
                w.WriteStartElement("soap", "Body", SoapNs);
                if (!ctx.Request.Url.AbsolutePath.EndsWith("/Service.asmx", StringComparison.OrdinalIgnoreCase))
                    Fault(ctx, w, "No service at " + ctx.Request.Url.AbsolutePath);
                else if (operation == "About")
                {
                    w.WriteStartElement("AboutResponse", Tempuri);
                    w.WriteElementString("AboutResult", Tempuri, About());
                    w.WriteEndElement();
                }
                else if (operation == "ElveTia")
                {
                    w.WriteStartElement("ElveTiaResponse", Tempuri);
                    w.WriteStartElement("ElveTiaResult", Tempuri);
                    DataSet ds = ElveTia();
                    ds.WriteXmlSchema(w);
                    ds.WriteXml(w, XmlWriteMode.DiffGram);
                    w.WriteEndElement();
                    w.WriteEndElement();
                }
                else
                    Fault(ctx, w, "Unknown operation " + (operation ?? "(none)"));
                w.WriteEndElement();
                w.WriteEndElement();
            }
            ctx.Response.ContentType = "text/xml; charset=utf-8";
            ctx.Response.ContentLength64 = buffer.Length;
            ctx.Response.OutputStream.Write(buffer.GetBuffer(), 0, (int)buffer.Length);
        }

        static void Fault(HttpListenerContext ctx, XmlWriter w, string message)
        {
            ctx.Response.StatusCode = 500;
            w.WriteStartElement("soap", "Fault", SoapNs);
            w.WriteElementString("faultcode", "soap:Client");
            w.WriteElementString("faultstring", message);
            w.WriteEndElement();
        }

        static string About()
        {
            string engines;
            try { engines = ReadEngines().Rows.Count + " engine(s)"; }
            catch (Exception e) { engines = e.Message; }
            return "Ralvavan WebServices stand-in (EnumDb): " + engines + " from " + settingsFile;
        }

        /// <summary>One row per engine line of the settings file, or a table "error" with the reason.</summary>
        static DataSet ElveTia()
        {
            DataSet ds = new DataSet("NewDataSet");
            try
            {
                ds.Tables.Add(ReadEngines());
            }
            catch (Exception e)
            {
                DataTable error = new DataTable("error");
                error.Columns.Add("Message", typeof(string));
                error.Rows.Add(e.Message);
                ds.Tables.Add(error);
            }
            ds.AcceptChanges();
            return ds;
        }

        static DataTable ReadEngines()
        {
            DataTable t = new DataTable("Engines");
            t.Columns.Add("Engine", typeof(string));
            t.Columns.Add("Prefix", typeof(string));
            t.Columns.Add("Connection", typeof(string));
            t.Columns.Add("Site", typeof(string));
            if (!File.Exists(settingsFile))
                throw new IOException("Ralvavan WebServices: settings file " + settingsFile + " not found");
            string[] lines = File.ReadAllLines(settingsFile);
            for (int i = 0; i < lines.Length; i++)
            {
                string line = lines[i].Trim();
                if (line.Length == 0 || line.StartsWith("#"))
                    continue;
                string[] f = line.Split(new char[] { '|' }, 4);
                string engine = f[0].Trim().ToLower();
                if (f.Length < 4 || (engine != "sql2000" && engine != "sql2005" && engine != "vistadb"))
                    throw new FormatException("Ralvavan WebServices: " + settingsFile + " line " + (i + 1)
                        + ": expected sql2000|sql2005|vistadb, then |Prefix|Site|Connection");
                t.Rows.Add(f[0].Trim(), f[1].Trim(), f[3].Trim(), f[2].Trim());
            }
            return t;
        }
    }
}
