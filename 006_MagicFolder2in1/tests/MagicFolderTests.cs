// The magic-folder jobs through MagicFolder_2in1 (006) and UploadToRalvavan.Send (007), as 011 and 010
// call them, on the VistaDB stand-in and on the SQL Server stand-in; then the rules they rest on.
// Engines and connection strings come from the EnumDb stand-in through 012; each test makes its own
// account: a UserTable row with a unique e-mail and its database pcsec<UserID> from schema/Account.sql.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using MagicFolderCreator;
using Ralvavan.SQL;
using VistaDB;
using VistaDB.Provider;
using TestData;
using Xunit;
using MagicFolder2in1 = MagicFolder_2in1.MagicFolder_2in1;

namespace MagicFolder.Tests
{
    /// <summary>
    /// xUnit makes a new instance for each test, so dir and users belong to one test. Dispose then
    /// removes that test's UserTable rows.
    /// </summary>
    public class MagicFolderJobs : IDisposable
    {
        /// <summary>
        /// Shared by all instances. MakeAccount locks it because Random is not safe for concurrent
        /// use.
        /// </summary>
        static readonly Random random = new Random();
        /// <summary>
        /// A /tmp path unique to each test. Only SendUploadsAScanXml creates it on disk; the other
        /// tests store its paths as plain strings.
        /// </summary>
        readonly string dir = "/tmp/mf" + Guid.NewGuid().ToString("N").Substring(0, 10);
        /// <summary>
        /// Pairs of engine name and e-mail, one per MakeAccount call, read back by Dispose.
        /// </summary>
        readonly List<string[]> users = new List<string[]>();

        /// <summary>A new user of the engine and its account database; returns the account as 011 lists it.</summary>
        string MakeAccount(string engine)
        {
            sqlTypes type = Names.stringToSqlTypes(engine);
            string email = "mf" + Guid.NewGuid().ToString("N").Substring(0, 10) + "@test.local";
            int id;
            // Next excludes its upper bound, so ids run from 100000 to 99999998. An id of 4827193
            // gives the database name "engine prefix + 4827193".
            lock (random) id = random.Next(100000, 99999999);
            string db = Names.getDatabasePrefix(type) + id, baseCs = ConnectionString.getString(type);
            // The VistaDB base file gets the PCSecretary schema only when the file does not exist
            // yet. Each account file is built from Account.sql.
            if (type == sqlTypes.vistaDB)
            {
                string file = new VistaDBConnection(baseCs).DataSource;
                if (!File.Exists(file)) SqlCore.TSqlBatch.RunScript(file, SchemaScripts.Read("PCSecretary.sql"));
                SqlCore.TSqlBatch.RunScript(new VistaDBConnection(ConnectionString.getString(type, db)).DataSource, SchemaScripts.Read("Account.sql"));
                using (var cn = new VistaDBConnection(baseCs))
                {
                    cn.Open();
                    // The user row goes into the base database, not the account database;
                    // AccountListShowsTheUser expects the account list to include it.
                    var cmd = new VistaDBCommand("INSERT INTO UserTable(UserID, Email, FirstName, LastName) VALUES (@pID, @pEmail, 'Ann', 'Lee')", cn);
                    cmd.Parameters.Add("@pID", VistaDBType.BigInt).Value = id;
                    cmd.Parameters.Add("@pEmail", VistaDBType.NVarChar, 255).Value = email;
                    cmd.ExecuteNonQuery();
                }
            }
            else
                SchemaScripts.MakeSqlAccount(type, id, email);
            // The pair is recorded only after the row exists, so Dispose never deletes a row that
            // was never inserted.
            users.Add(new[] { engine, email });
            return email + "  (ID" + id + ": Ann Lee)";
        }

        /// <summary>The first value a query gives in the account's database.</summary>
        static long Count(MagicFolder2in1 mf, string engine, string sql)
        {
            // Queries run on the instance's own connection string, so the counts cover only this
            // test's account.
            string cs = mf.getConnectionString();
            // Any engine name other than "vistaDB" is queried through SqlClient.
            if (engine == "vistaDB")
                using (var cn = new VistaDBConnection(cs)) { cn.Open(); return Convert.ToInt64(new VistaDBCommand(sql, cn).ExecuteScalar()); }
            using (var cn = new SqlConnection(cs)) { cn.Open(); return Convert.ToInt64(new SqlCommand(sql, cn).ExecuteScalar()); }
        }

        /// <summary>
        /// Deletes only the UserTable rows, each matched by e-mail on its engine's base connection
        /// string.
        /// </summary>
        public void Dispose()
        {
            foreach (var u in users)
            {
                string cs = ConnectionString.getString(Names.stringToSqlTypes(u[0]));
                if (u[0] == "vistaDB")
                    using (var cn = new VistaDBConnection(cs))
                    {
                        cn.Open();
                        var cmd = new VistaDBCommand("DELETE FROM UserTable WHERE Email=@pEmail", cn);
                        cmd.Parameters.Add("@pEmail", VistaDBType.NVarChar, 255).Value = u[1];
                        cmd.ExecuteNonQuery();
                    }
                else
                    using (var cn = new SqlConnection(cs))
                    {
                        cn.Open();
                        var cmd = new SqlCommand("DELETE FROM UserTable WHERE Email=@pEmail", cn);
                        cmd.Parameters.AddWithValue("@pEmail", u[1]);
                        cmd.ExecuteNonQuery();
                    }
            }
        }

        /// <summary>A magic folder of these topics holding these paths (path|title for a title).</summary>
        static MagicFolder2in1 SaveFolder(string engine, string account, string[] topics, params string[] paths)
        {
            // Topics are added and the folder saved before any path is added; every test here
            // follows that order.
            var mf = new MagicFolder2in1(Names.stringToSqlTypes(engine), account);
            foreach (string t in topics) mf.addTopic(t);
            mf.Save();
            foreach (string p in paths)
                if (p.Contains("|")) mf.AddUri(p.Split('|')[0], p.Split('|')[1]); else mf.AddUri(p);
            // A failed save fails the test here, not later in a search.
            Assert.True(mf.SaveUriToDatabase());
            return mf;
        }

        /// <summary>The paths of the results of one kind, as 010 shows them (through convertMagicFileType).</summary>
        static string[] Found(ArrayList results, string type)
        {
            Assert.NotNull(results);
            // Each result goes through convertMagicFileType, then is filtered by kind and sorted,
            // so the assertions do not depend on the order a search returns.
            return results.Cast<object>().Select(MagicFolder2in1.convertMagicFileType)
                .Where(f => f.Type == type).Select(f => f.Path).OrderBy(p => p).ToArray();
        }

        /// <summary>
        /// Shared by all tests. Progress reporting must be on because the searches report on it;
        /// without a worker they return null, as SearchThatStopsOnAnErrorReturnsNull shows.
        /// </summary>
        static readonly BackgroundWorker worker = new BackgroundWorker { WorkerReportsProgress = true, WorkerSupportsCancellation = true };

        [Theory, InlineData("vistaDB"), InlineData("sql2000")]
        public void SavedUrisAreFoundByTheFiveSearches(string engine)
        {
            string account = MakeAccount(engine);
            var mf = SaveFolder(engine, account, new[] { "tax report", "2019" },
                dir + "/taxes|taxes", dir + "/taxes/report.pdf", dir + "/taxes/sub/old.txt", dir + "/taxes2/other.txt",
                "http://example.com/tax/report|Tax report", "http://example.com/y|Yearly summary");
            // One DoWorkEventArgs serves every search here; none of them is cancelled.
            var e = new DoWorkEventArgs(null);

            // Of the saved file paths, only report.pdf contains both words; old.txt and other.txt
            // contain only "taxes".
            Assert.Equal(new[] { dir + "/taxes/report.pdf" }, Found(mf.SearchFilesInDatabase("taxes report", worker, e), "file"));
            // dir/taxes2 is never saved as a path of its own, only inside other.txt's path, so
            // dir/taxes is the one folder found.
            Assert.Equal(new[] { dir + "/taxes" }, Found(mf.SearchFoldersInDatabase("taxes", worker, e), "folder"));
            // "example" appears in both web addresses, so both come back.
            Assert.Equal(new[] { "http://example.com/tax/report", "http://example.com/y" }, Found(mf.SearchWebInDatabase("example", worker, e), "web"));
            // "yearly" appears in neither address, only in the title "Yearly summary", so the
            // match must come from the title and ignore case.
            Assert.Equal(new[] { "http://example.com/y" }, Found(mf.SearchWebInDatabase("yearly", worker, e), "web"));
            // The trailing slash keeps dir/taxes2/other.txt out: its path starts with dir/taxes
            // but not with dir/taxes/. sub/old.txt shows that subfolders are included.
            Assert.Equal(new[] { dir + "/taxes/report.pdf", dir + "/taxes/sub/old.txt" }, Found(mf.SearchFoldersAndSubFoldersInDatabase(dir + "/taxes/"), "file"));
            // The same two files are expected, sub/old.txt included.
            Assert.Equal(new[] { dir + "/taxes/report.pdf", dir + "/taxes/sub/old.txt" }, Found(mf.SearchFilesWithinAFolder(dir + "/taxes/"), "file"));
            // the folder links its two topics, itself and the six items
            Assert.Equal(9, Count(mf, engine, "SELECT COUNT(*) FROM Network WHERE FromGlobalID IN (SELECT GlobalID FROM GlobalID WHERE Type=4)"));
        }

        [Theory, InlineData("vistaDB"), InlineData("sql2000")]
        public void RenamingAFolderMovesItsFiles(string engine)
        {
            string account = MakeAccount(engine);
            // dir/older.txt shares the dir/old prefix without lying inside the folder.
            var mf = SaveFolder(engine, account, new[] { "projects" },
                dir + "/old|old", dir + "/old/a.txt", dir + "/old/sub/b.txt", dir + "/older.txt");

            var rename = new MagicFolder2in1(Names.stringToSqlTypes(engine), account);
            // The three-argument AddUri gives the new path, its title and the old path. The rename
            // runs on a separate instance with no topics.
            rename.AddUri(dir + "/new", "new", dir + "/old");
            Assert.True(rename.RenameUriToDatabase(false, null, null));

            Assert.Equal(new[] { dir + "/new/a.txt", dir + "/new/sub/b.txt" }, Found(mf.SearchFoldersAndSubFoldersInDatabase(dir + "/new"), "file"));
            // The old prefix still matches older.txt, which the rename left in place; only the
            // items inside dir/old moved.
            Assert.Equal(new[] { dir + "/older.txt" }, Found(mf.SearchFoldersAndSubFoldersInDatabase(dir + "/old"), "file"));
            // Only the renamed folder remains as a folder under dir.
            Assert.Equal(new[] { dir + "/new" }, Found(mf.SearchFoldersInDatabase(dir, worker, new DoWorkEventArgs(null)), "folder"));
            // the moved rows keep their links
            Assert.Equal(4, Count(mf, engine, "SELECT COUNT(*) FROM Network WHERE ToGlobalID IN (SELECT GlobalID FROM GlobalID WHERE Type IN (6, 20))"));
        }

        [Theory, InlineData("vistaDB"), InlineData("sql2000")]
        public void WipeRemovesAnItemWithAllItsLinks(string engine)
        {
            string account = MakeAccount(engine);
            // shared.txt is saved under both folders, so it is linked from two folders.
            SaveFolder(engine, account, new[] { "alpha" }, dir + "/shared.txt", dir + "/kept.txt");
            SaveFolder(engine, account, new[] { "beta" }, dir + "/shared.txt");

            var wipe = new MagicFolder2in1(Names.stringToSqlTypes(engine), account);
            wipe.AddUri(dir + "/shared.txt");
            // The wiping instance holds only the path, no topics.
            Assert.True(wipe.WipeUriFromDatabase());

            // One wipe removes the item from both folders, leaving kept.txt as the only file.
            Assert.Equal(new[] { dir + "/kept.txt" }, Found(wipe.SearchFilesInDatabase(dir, worker, new DoWorkEventArgs(null)), "file"));
            // Type 6 is the file kind (see UriIsClassifiedAsFileFolderOrWeb), so only kept.txt's
            // row may remain.
            Assert.Equal(1, Count(wipe, engine, "SELECT COUNT(*) FROM GlobalID WHERE Type=6"));
            // No Network row may point at a GlobalID that no longer exists.
            Assert.Equal(0, Count(wipe, engine, "SELECT COUNT(*) FROM Network WHERE ToGlobalID NOT IN (SELECT GlobalID FROM GlobalID)"));
        }

        [Theory, InlineData("vistaDB"), InlineData("sql2000")]
        public void AccountListShowsTheUser(string engine)
        {
            string account = MakeAccount(engine);
            // getAccountList takes the engine name as a string, and the account string must appear
            // in it verbatim.
            Assert.Contains(account, MagicFolder2in1.getAccountList(engine).Cast<string>());
        }

        [Theory, InlineData("vistaDB"), InlineData("sql2000")]
        public void SendUploadsAScanXml(string engine)
        {
            string account = MakeAccount(engine);
            // Send reads the scan file from disk, so this test alone creates dir.
            Directory.CreateDirectory(dir);
            string xml = Path.Combine(dir, "scan.xml");
            // The docs folder has a title, one file and two topics; the music folder has no file
            // and one topic.
            File.WriteAllText(xml, "<magicfolders>" +
                "<folder><path name=\"Docs\">" + dir + "/docs</path><path>" + dir + "/docs/plan.txt</path><topic>plans</topic><topic>work items</topic></folder>" +
                "<folder><path>" + dir + "/music</path><topic>music</topic></folder></magicfolders>");
            var progress = new List<string>();
            bool complete = false;
            UploadToRalvavan.MagicFolderUploadingEventDelegate onProgress = (folders, files, path) => progress.Add(folders + " " + files + " " + path);
            UploadToRalvavan.MagicFolderUploadingCompleteEventDelegate onComplete = () => complete = true;
            // The events are static, so the handlers are removed in finally even if Send throws,
            // keeping them out of later tests.
            UploadToRalvavan.magicFolderUploadingEvent += onProgress;
            UploadToRalvavan.magicFolderUploadingCompleteEvent += onComplete;
            try { UploadToRalvavan.Send(xml, engine, account); }
            finally
            {
                UploadToRalvavan.magicFolderUploadingEvent -= onProgress;
                UploadToRalvavan.magicFolderUploadingCompleteEvent -= onComplete;
            }

            Assert.True(complete);
            // Each report gives the folder count, the file count and the folder path: 1 0 at docs,
            // 1 1 after plan.txt, then 2 0 at music, where the file count starts again.
            Assert.Equal(new[] { "1 0 " + dir + "/docs", "1 1 " + dir + "/docs", "2 0 " + dir + "/music" }, progress);
            var mf = new MagicFolder2in1(Names.stringToSqlTypes(engine), account);
            var e = new DoWorkEventArgs(null);
            // Both folders of the XML are found as folders.
            Assert.Equal(new[] { dir + "/docs", dir + "/music" }, Found(mf.SearchFoldersInDatabase(dir, worker, e), "folder"));
            Assert.Equal(new[] { dir + "/docs/plan.txt" }, Found(mf.SearchFilesInDatabase("plan", worker, e), "file"));
            Assert.Equal(2, Count(mf, engine, "SELECT COUNT(*) FROM GlobalID WHERE Type=4"));
            Assert.Equal(3, Count(mf, engine, "SELECT COUNT(*) FROM Network WHERE ToGlobalID IN (SELECT GlobalID FROM GlobalID WHERE Type IN (6, 20))"));
        }

        [Fact]
        public void SqlServerFolderIsReusedOnlyForTheExactTopicSet()
        {
            // Works through MagicFolderCreator.MagicFolder directly, on the account's SqlClient
            // connection string.
            string cs = new MagicFolder2in1(sqlTypes.sql2000, MakeAccount("sql2000")).getConnectionString();
            // Each call saves a new folder with the given topics and returns its ID; an equal ID
            // means a stored folder was reused.
            Func<string[], string> save = topics =>
            {
                var f = new MagicFolderCreator.MagicFolder(cs);
                foreach (string t in topics) f.addTopic(t);
                f.Save();
                Assert.NotNull(f.ID);
                return f.ID;
            };
            string ab = save(new[] { "a", "b" });
            // Topic order does not matter: {b, a} reuses {a, b}.
            Assert.Equal(ab, save(new[] { "b", "a" }));
            // A subset or a superset of the topic set gets a new folder.
            Assert.NotEqual(ab, save(new[] { "a" }));
            Assert.NotEqual(ab, save(new[] { "a", "b", "c" }));
            // a topic matches only the same keywords in the same order
            string xy = save(new[] { "x y" });
            // Keyword order inside a topic does matter, as in Topic.Save, which compares
            // KeywordID-Seq lists: "x y" gives "K1-1,K2-2," while "y x" gives "K2-1,K1-2,".
            Assert.NotEqual(xy, save(new[] { "x" }));
            Assert.NotEqual(xy, save(new[] { "y x" }));
        }

        [Fact]
        public void VistaDBFolderIsReusedOnlyForTheExactTopics()
        {
            string account = MakeAccount("vistaDB");
            // "tax report" begins with the same keywords as "tax report 2019", yet it must become
            // a topic of its own.
            var mf = SaveFolder("vistaDB", account, new[] { "docs", "tax report 2019" }, dir + "/a.txt");
            SaveFolder("vistaDB", account, new[] { "docs", "tax report" }, dir + "/b.txt");
            SaveFolder("vistaDB", account, new[] { "docs" }, dir + "/c.txt");
            // Topics are saved as type 3 (Topic.DBType). docs, "tax report 2019" and "tax report"
            // make three rows, though docs is used by all three folders.
            Assert.Equal(3, Count(mf, "vistaDB", "SELECT COUNT(*) FROM GlobalID WHERE Type=3"));
            // Each of the three distinct topic sets is expected to get its own type-4 row.
            Assert.Equal(3, Count(mf, "vistaDB", "SELECT COUNT(*) FROM GlobalID WHERE Type=4"));
        }

        [Fact]
        public void SqlServerRenameOfAWebAddressSucceeds()
        {
            // The account is fresh and nothing is stored under the old address, yet the rename is
            // still expected to return true.
            var f = new MagicFolderCreator.MagicFolder(new MagicFolder2in1(sqlTypes.sql2000, MakeAccount("sql2000")).getConnectionString());
            f.AddUri("http://example.com/new", "new", "http://example.com/old");
            Assert.True(f.RenameUriToDatabase(false, null, null));
        }

        [Theory, InlineData("vistaDB"), InlineData("sql2000")]
        public void SearchThatStopsOnAnErrorReturnsNull(string engine)
        {
            // without a worker the progress report throws on the first row
            var mf = SaveFolder(engine, MakeAccount(engine), new[] { "news" }, dir + "/news|news", dir + "/news/today.txt", "http://example.com/news|News");
            // With null worker and args, each search returns null instead of throwing.
            Assert.Null(mf.SearchFilesInDatabase("news", null, null));
            Assert.Null(mf.SearchWebInDatabase("news", null, null));
            Assert.Null(mf.SearchFoldersInDatabase(dir, null, null));
        }

        [Theory]
        [InlineData("/tmp/docs/a.txt", "6", "a.txt")]
        [InlineData("/tmp/docs", "20", "docs")]
        [InlineData("http://example.com/a.html", "7", "[Untitled]")]
        public void UriIsClassifiedAsFileFolderOrWeb(string path, string type, string title)
        {
            // The kind and title come from the path string: a file is titled by its name, a folder
            // by its last name, and a web address gets "[Untitled]".
            var uri = new MagicFolderUri(path);
            Assert.Equal(type, uri.Type);
            Assert.Equal(title, uri.Title);
        }
    }
}
