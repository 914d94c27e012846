// Stand-in for the UltiDev Cassini configuration API (UltiDev.Cassini.Configuration: Metabase and
// ApplicationEntry), with the members 004_RegisterCassiniServer calls. The registrations are kept in
// one XML file, the "metabase": $CASSINI_METABASE, or <ApplicationData>/UltiDev/Cassini/Metabase.xml.
// The configuration web service (ConfigurationService.cs) reads the same file.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Xml;

namespace UltiDev.Cassini.Configuration
{
    public class ApplicationEntry
    {
        public Guid ApplicationID;
        public string Name, Description, PhysicalPath, DefaultDocument;
        public bool KeepRunning;
        public int Port;
        public string FrameworkVersion = "2.0";

        public string Url { get { return "http://localhost:" + Port + "/"; } }

        public string GetFriendlyName() { return Name; }

        /// <summary>True when something answers on the application's port.</summary>
        public bool IsRunning()
        {
            try { using (TcpClient c = new TcpClient()) { c.Connect(IPAddress.Loopback, Port); return true; } }
            catch (SocketException) { return false; }
        }
    }

    public class Metabase
    {
        List<ApplicationEntry> applications = new List<ApplicationEntry>();

        public Metabase() { }

        public static string FileName
        {
            get
            {
                string f = Environment.GetEnvironmentVariable("CASSINI_METABASE");
                if (string.IsNullOrEmpty(f))
                    f = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "UltiDev/Cassini/Metabase.xml");
                return f;
            }
        }

        public static Metabase Load()
        {
            Metabase m = new Metabase();
            if (!File.Exists(FileName)) return m;
            XmlDocument doc = new XmlDocument();
            doc.Load(FileName);
            foreach (XmlElement e in doc.DocumentElement.GetElementsByTagName("Application"))
            {
                ApplicationEntry a = new ApplicationEntry();
                a.ApplicationID = new Guid(e.GetAttribute("id"));
                a.Name = e.GetAttribute("name");
                a.Description = e.GetAttribute("description");
                a.PhysicalPath = e.GetAttribute("path");
                a.DefaultDocument = e.GetAttribute("defaultDocument");
                a.KeepRunning = e.GetAttribute("keepRunning") == "true";
                a.Port = int.Parse(e.GetAttribute("port"));
                a.FrameworkVersion = e.GetAttribute("frameworkVersion");
                m.applications.Add(a);
            }
            return m;
        }

        public ApplicationEntry FindApplication(Guid applicationID)
        {
            return applications.Find(a => a.ApplicationID == applicationID);
        }

        public void Save()
        {
            XmlDocument doc = new XmlDocument();
            XmlElement root = doc.CreateElement("Metabase");
            doc.AppendChild(root);
            foreach (ApplicationEntry a in applications)
            {
                XmlElement e = doc.CreateElement("Application");
                e.SetAttribute("id", a.ApplicationID.ToString());
                e.SetAttribute("name", a.Name);
                e.SetAttribute("description", a.Description);
                e.SetAttribute("path", a.PhysicalPath);
                e.SetAttribute("defaultDocument", a.DefaultDocument);
                e.SetAttribute("keepRunning", a.KeepRunning ? "true" : "false");
                e.SetAttribute("port", a.Port.ToString());
                e.SetAttribute("frameworkVersion", a.FrameworkVersion);
                root.AppendChild(e);
            }
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(FileName)));
            // Written beside and moved into place, so that the web service never reads half a file.
            string tmp = FileName + ".tmp";
            doc.Save(tmp);
            if (File.Exists(FileName)) File.Replace(tmp, FileName, null);
            else File.Move(tmp, FileName);
        }

        /// <summary>Registers an application on a free port that the metabase chooses.</summary>
        public static ApplicationEntry RegisterApplication(Guid applicationID, string name, string description,
            string physicalPath, string defaultDocument, bool keepRunning)
        {
            return RegisterApplication(applicationID, name, 0, description, physicalPath, defaultDocument, keepRunning);
        }

        /// <summary>Registers (or registers again) an application on the given port.</summary>
        public static ApplicationEntry RegisterApplication(Guid applicationID, string name, int port, string description,
            string physicalPath, string defaultDocument, bool keepRunning)
        {
            if (!Directory.Exists(physicalPath))
                throw new DirectoryNotFoundException("Application folder \"" + physicalPath + "\" does not exist.");
            Metabase m = Load();
            m.applications.RemoveAll(a => a.ApplicationID == applicationID);
            if (port == 0)
                port = m.FreePort();
            else if (m.applications.Exists(a => a.Port == port))
                throw new InvalidOperationException("Port " + port + " is already used by another application.");
            ApplicationEntry entry = new ApplicationEntry();
            entry.ApplicationID = applicationID;
            entry.Name = name;
            entry.Port = port;
            entry.Description = description;
            entry.PhysicalPath = physicalPath;
            entry.DefaultDocument = defaultDocument;
            entry.KeepRunning = keepRunning;
            m.applications.Add(entry);
            m.Save();
            return entry;
        }

        public static void UnregisterApplication(Guid applicationID)
        {
            Metabase m = Load();
            if (m.applications.RemoveAll(a => a.ApplicationID == applicationID) > 0)
                m.Save();
        }

        /// <summary>A port that nothing listens on and no other application is registered on.</summary>
        int FreePort()
        {
            while (true)
            {
                TcpListener l = new TcpListener(IPAddress.Loopback, 0);
                l.Start();
                int port = ((IPEndPoint)l.LocalEndpoint).Port;
                l.Stop();
                if (!applications.Exists(a => a.Port == port)) return port;
            }
        }
    }
}
