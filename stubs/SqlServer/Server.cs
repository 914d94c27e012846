// Stands in for Microsoft SQL Server: listens on 127.0.0.1, keeps the catalog of attached databases
// (each a SQLite file <db>.mdf with <db>_log.ldf beside it in the data folder) and the open sessions.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace SqlServer
{
    public sealed class Server
    {
        readonly object gate = new object();
        readonly List<Session> sessions = new List<Session>();
        readonly string catalogFile;
        TcpListener listener;
        int nextSpid = 51;

        public string DataFolder { get; private set; }

        public Server(string dataFolder)
        {
            DataFolder = Path.GetFullPath(dataFolder);
            Directory.CreateDirectory(DataFolder);
            catalogFile = Path.Combine(DataFolder, "catalog.txt");
            lock (gate)
                if (Find("master") == null) Create("master");
        }

        /// <summary>Starts accepting connections in the background; returns the port (0 picks a free one).</summary>
        public int Start(int port)
        {
            listener = new TcpListener(IPAddress.Loopback, port);
            listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
            listener.Start();
            new Thread(Accept) { IsBackground = true }.Start();
            return ((IPEndPoint)listener.LocalEndpoint).Port;
        }

        public void Stop()
        {
            listener.Stop();
            foreach (Session s in Sessions()) s.Kill();
        }

        void Accept()
        {
            while (true)
            {
                TcpClient client;
                try { client = listener.AcceptTcpClient(); }
                catch (Exception) { return; }
                client.NoDelay = true;
                Session s;
                lock (gate) { s = new Session(this, client, nextSpid++); sessions.Add(s); }
                s.Start();
            }
        }

        internal Session[] Sessions() { lock (gate) return sessions.ToArray(); }

        internal bool Remove(Session s) { lock (gate) return sessions.Remove(s); }

        internal Session FindSession(int spid) { lock (gate) return sessions.FirstOrDefault(s => s.Spid == spid); }

        // ---- catalog: one line per attached database, "name<TAB>file<TAB>file...", read anew each time
        // so that a database created by the "exec" command line while the server runs is seen.

        internal List<string[]> Catalog()
        {
            lock (gate)
            {
                if (!File.Exists(catalogFile)) return new List<string[]>();
                return File.ReadAllLines(catalogFile).Where(l => l.Length > 0).Select(l => l.Split('\t')).ToList();
            }
        }

        void SaveCatalog(List<string[]> entries)
        {
            File.WriteAllLines(catalogFile, entries.Select(e => string.Join("\t", e)).ToArray());
        }

        /// <summary>The catalog entry (name, files...) of a database, names compared without case.</summary>
        internal string[] Find(string name)
        {
            return Catalog().FirstOrDefault(e => string.Equals(e[0], name, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>The data file of an entry: the first .mdf, else the first file.</summary>
        internal static string DataFile(string[] entry)
        {
            return entry.Skip(1).FirstOrDefault(f => f.EndsWith(".mdf", StringComparison.OrdinalIgnoreCase)) ?? entry[1];
        }

        internal string[] Create(string name)
        {
            lock (gate)
            {
                if (Find(name) != null) throw new SqlError(1801, "Database '" + name + "' already exists. Choose a different database name.");
                string mdf = Path.Combine(DataFolder, name + ".mdf"), ldf = Path.Combine(DataFolder, name + "_log.ldf");
                foreach (string f in new[] { mdf, ldf })
                    if (File.Exists(f)) throw new SqlError(5170, "Cannot create file '" + f + "' because it already exists. Change the file path or the file name, and retry the operation.");
                Mono.Data.Sqlite.SqliteConnection.CreateFile(mdf);
                File.WriteAllText(ldf, "");
                var entry = new[] { name, mdf, ldf };
                var all = Catalog();
                all.Add(entry);
                SaveCatalog(all);
                return entry;
            }
        }

        internal void Attach(string name, List<string> files)
        {
            lock (gate)
            {
                if (Find(name) != null) throw new SqlError(1801, "Database '" + name + "' already exists. Choose a different database name.");
                var entry = new List<string> { name };
                foreach (string f in files)
                {
                    string real = RealPath(f);
                    if (real == null) throw new SqlError(5120, "Unable to open the physical file \"" + f + "\". Operating system error 2: \"2(The system cannot find the file specified.)\".");
                    entry.Add(real);
                }
                var all = Catalog();
                all.Add(entry.ToArray());
                SaveCatalog(all);
            }
        }

        internal void Detach(string name, Session caller)
        {
            lock (gate)
            {
                string[] entry = Find(name);
                if (entry == null || entry[0].Equals("master", StringComparison.OrdinalIgnoreCase))
                    throw new SqlError(15010, "The database '" + name + "' does not exist. Supply a valid database name. To see available databases, use sys.databases.");
                if (sessions.Any(s => string.Equals(s.Database, entry[0], StringComparison.OrdinalIgnoreCase)))
                    throw new SqlError(3703, "Cannot detach the database '" + entry[0] + "' because it is currently in use.");
                SaveCatalog(Catalog().Where(e => e != null && !string.Equals(e[0], entry[0], StringComparison.OrdinalIgnoreCase)).ToList());
            }
        }

        /// <summary>
        /// The existing file a client names, found without regard to case or the path separator
        /// (the callers build Windows-style and lowercased paths); null when there is none.
        /// </summary>
        internal static string RealPath(string path)
        {
            path = path.Trim().Replace('\\', '/');
            if (File.Exists(path)) return Path.GetFullPath(path);
            string current = path.StartsWith("/") ? "/" : Directory.GetCurrentDirectory();
            foreach (string part in path.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries))
            {
                if (!Directory.Exists(current)) return null;
                string match = Directory.GetFileSystemEntries(current)
                    .FirstOrDefault(e => string.Equals(Path.GetFileName(e), part, StringComparison.OrdinalIgnoreCase));
                if (match == null) return null;
                current = match;
            }
            return File.Exists(current) ? current : null;
        }
    }

    /// <summary>An error the server reports to the client with its SQL Server number.</summary>
    sealed class SqlError : Exception
    {
        public readonly int Number;
        public SqlError(int number, string message) : base(message) { Number = number; }
    }
}
