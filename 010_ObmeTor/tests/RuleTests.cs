// The program start (Main: noshow, then a second start with quit) as its own process, and the rules the
// jobs rest on: change events kept only when written within 3 minutes, repeated events removed with
// the old path kept through save and load, delete/rename to all accounts, watchers only for checked
// folders with types, file types as whole entries, settings saved without file types, a sql2005
// connection string.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using ELVETIA;
using Xunit;

namespace ObmeTor.Tests
{
    /// <summary>
    /// A rule test class: xUnit builds a new instance for each test, so each gets its own temp
    /// folder, and every account made through Account() is dropped in Dispose.
    /// </summary>
    public class FileSyncRules : IDisposable
    {
        readonly string dir = "/tmp/fr" + Guid.NewGuid().ToString("N").Substring(0, 10);
        readonly List<string> accounts = new List<string>();

        public FileSyncRules()
        {
            Directory.CreateDirectory(dir);
            Accounts.WatchMessageBoxes();
        }

        public void Dispose()
        {
            foreach (string a in accounts) Accounts.Drop(a);
            Directory.Delete(dir, true);
        }

        /// <summary>
        /// Records the account so Dispose can drop it even when the test fails.
        /// </summary>
        string Account()
        {
            string a = Accounts.Make();
            accounts.Add(a);
            return a;
        }

        [Fact]
        public void StartNoshowThenQuitSavesHistory()
        {
            // HOME is redirected in Start, so the program finds its config and writes its history
            // under this folder.
            string home = dir + "/home", settings = home + "/Ralvavan Saved Files/Personal Settings/", file = home + "/watch/report.txt";
            string account = Account();
            Directory.CreateDirectory(settings);
            Directory.CreateDirectory(home + "/watch");
            File.WriteAllText(settings + "RALVAVAN Watcher.config", "<SQL SQLType=\"sql2000\" SQLAccount=\"" + account
                + "\"><Watcher FileLibrary=\".txt\"><Folder Path=\"" + home + "/watch\" Types=\".txt\" Checked=\"true\"/></Watcher></SQL>");
            Process first = Start(home, "noshow");
            try
            {
                // Main opens the remoting port only in the instance that runs, so an open port
                // means the first start is up.
                Assert.True(Accounts.WaitFor(() => Listening(), 60), "remoting port 10126 not open");
                // The port opens before Load has started the watchers: write until the file is synced.
                Assert.True(Accounts.WaitFor(() =>
                {
                    // Appends again on each outer try, waiting up to 4 seconds per write and 60
                    // seconds in all, so a write made before the watchers started is not the only
                    // chance.
                    File.AppendAllText(file, "quarterly report");
                    return Accounts.WaitFor(() => Accounts.Count(account, file) == 1, 4);
                }, 60), "file not in the account");

                // The port is taken, so this start sends quit to the first instance and exits.
                Process second = Start(home, "quit");
                Assert.True(second.WaitForExit(30000));
                Assert.True(first.WaitForExit(30000), "quit did not end the running one");
                // The history file only has the path if the first instance saved it on quit.
                Assert.Contains("Path=\"" + file + "\"", File.ReadAllText(settings + "RALVAVAN_FileHistory.xml"));
            }
            finally
            {
                // Kills the first instance if an assert failed before it ended.
                if (!first.HasExited) first.Kill();
            }
        }

        /// <summary>
        /// The same probe Main uses: a successful connect means an instance is listening.
        /// </summary>
        static bool Listening()
        {
            try { using (new TcpClient("127.0.0.1", ElvaLio.RemotingClass.FileSyncRemotingPort)) return true; }
            catch (SocketException) { return false; }
        }

        static Process Start(string home, string arg)
        {
            // UseShellExecute must be false for the environment variables set below to apply.
            var psi = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Ralvavan File Sync.exe") + "\" " + arg) { UseShellExecute = false };
            psi.EnvironmentVariables["HOME"] = home;
            // Lets Mono resolve paths without regard to case or separator style.
            psi.EnvironmentVariables["MONO_IOMAP"] = "all";
            return Process.Start(psi);
        }

        [Fact]
        public void ChangeKeptOnlyWhenWrittenWithinThreeMinutes()
        {
            var w = new ObmeTor(Accounts.Engine, null) { watchPath = dir, fileWatchType = ".txt" };
            w.clearHistory();
            File.WriteAllText(dir + "/fresh.txt", "new text");
            File.WriteAllText(dir + "/stale.txt", "old text");
            // Backdated 10 minutes, outside the 3-minute window, so its change event should be
            // dropped.
            File.SetLastWriteTime(dir + "/stale.txt", DateTime.Now.AddMinutes(-10));
            // The private handler is called directly with a null sender, with no real watcher
            // involved.
            MethodInfo changed = typeof(ObmeTor).GetMethod("watcher_Changed", BindingFlags.NonPublic | BindingFlags.Instance);
            foreach (string name in new[] { "stale.txt", "fresh.txt" })
                changed.Invoke(w, new object[] { null, new FileSystemEventArgs(WatcherChangeTypes.Changed, dir, name) });

            Assert.True(Accounts.WaitFor(() => w.fileList.Count > 0, 10));
            // Waits a further 1.5 seconds so that a late entry for stale.txt would show up before
            // Single checks the count.
            Thread.Sleep(1500);
            EnrollFiles only = Assert.Single(w.fileList);
            Assert.Equal(dir + "/fresh.txt", only.path);
            // A kept change is recorded as code 1, an update.
            Assert.Equal(1, only.eventType);
        }

        [Fact]
        public void RepeatedEventsRemovedOldPathKept()
        {
            string a = dir + "/a.txt", b = dir + "/b.txt";
            DateTime t = DateTime.Now.AddMinutes(-30);
            var w = new ObmeTor(Accounts.Engine, null);
            w.clearHistory();
            // Three events for a.txt: one create, then updates at +5 and +10 minutes; the two
            // updates share path, old path and code.
            w.AddToHistoryList(a, t, 3);
            w.AddToHistoryList(a, t.AddMinutes(5), 1);
            w.AddToHistoryList(a, t.AddMinutes(10), 1);
            w.AddToHistoryList(new EnrollFiles { path = b, oldPath = a, time = t.AddMinutes(20), eventType = 5 });

            List<EnrollFiles> history = w.getHistoryList();
            // The +5 update is dropped as a repeat; the create stays because its code differs; the
            // rename stays because of its old path. Order is by time, oldest first.
            Assert.Equal(new[] { 3, 1, 5 }, history.Select(e => e.eventType));
            // The update kept is the newer one, at +10 minutes.
            Assert.Equal(t.AddMinutes(10), history[1].time);

            ObmeTor.HistoryFileName = dir + "/history.xml";
            // Save and load are static and work on the file set just above.
            ObmeTor.saveHistoryToFile();
            ObmeTor.loadHistoryFromFile();
            // The rename's old path must come back from the file unchanged.
            Assert.Equal(a, w.fileList.Single(e => e.eventType == 5).oldPath);
        }

        [Fact]
        public void DeleteAndRenameGoToAllAccountsCreateToTheChosenOne()
        {
            string chosen = Account(), other = Account();
            string kept = dir + "/kept.txt", renamed = dir + "/renamed.txt", gone = dir + "/gone.txt", made = dir + "/made.txt";
            // Both accounts hold kept.txt and gone.txt before the upload.
            Accounts.Put(chosen, kept, gone);
            Accounts.Put(other, kept, gone);

            // The upload is made for the chosen account only.
            SQLTalk.upLoadMagicFolders(Accounts.Engine, chosen, new List<EnrollFiles> {
                new EnrollFiles { path = made, oldPath = "", time = DateTime.Now, eventType = 3 },
                new EnrollFiles { path = renamed, oldPath = kept, time = DateTime.Now, eventType = 5 },
                new EnrollFiles { path = gone, oldPath = "", time = DateTime.Now, eventType = 2 } });

            foreach (string acct in new[] { chosen, other })
            {
                Assert.Equal(1, Accounts.Count(acct, renamed));
                Assert.Equal(0, Accounts.Count(acct, kept));
                Assert.Equal(0, Accounts.Count(acct, gone));
            }
            // The create reaches only the chosen account, while the rename and the delete also
            // changed the other one.
            Assert.Equal(1, Accounts.Count(chosen, made));
            Assert.Equal(0, Accounts.Count(other, made));
        }

        [Fact]
        public void FileTypesMatchWholeEntries()
        {
            var setting = new UserSetting();
            string folder = dir.ToLower();
            // Three types added in order and stored as "|"-separated entries.
            foreach (string type in new[] { ".tiff", ".doc", ".tif" }) setting.addFileWatchType(folder, type);
            Assert.Equal(".tiff|.doc|.tif", setting.getFileWatchType(folder));
            // ".do" is not a whole entry, so .doc stays.
            setting.removeFileWatchType(folder, ".do");
            // Removes .tif regardless of case and leaves .tiff.
            setting.removeFileWatchType(folder, ".TIF");
            Assert.Equal(".tiff|.doc", setting.getFileWatchType(folder));
        }

        [Fact]
        public void SettingsSavedWithoutFileTypes()
        {
            var setting = new UserSetting { SQLAccount = "ann@test.local" };
            // With no file types at all, saving must still write the account.
            setting.GetWatchTypes.Clear();
            setting.saveSettingToFile(dir + "/watcher.config");
            var loaded = new UserSetting();
            loaded.loadSettingFromFile(dir + "/watcher.config");
            Assert.Equal("ann@test.local", loaded.SQLAccount);
        }

        [Fact]
        public void Sql2005HasAConnectionString()
        {
            // The type is looked up by name in the program's assembly and called through
            // reflection.
            Type t = typeof(Form1).Assembly.GetType("ELVETIA.ElveTiaConnectionString");
            object c = Activator.CreateInstance(t, Ralvavan.SQL.sqlTypes.sql2005);
            Assert.False(string.IsNullOrEmpty((string)t.GetMethod("getString").Invoke(c, null)));
        }

        [Fact]
        public void WatchersOnlyForCheckedFoldersWithTypes()
        {
            var setting = new UserSetting();
            setting.GetWatchDirectories.Clear();
            setting.GetWatchTypes.Clear();
            foreach (string d in new[] { "/on", "/off", "/untyped" }) Directory.CreateDirectory(dir + d);
            // Three folders: unchecked with a type, checked without types, and checked with a
            // type; only the last should get a watcher.
            setting.addWatchDirectory(dir + "/off", false);
            setting.addFileWatchType(dir + "/off", ".txt");
            setting.addWatchDirectory(dir + "/untyped", true);
            setting.addWatchDirectory(dir + "/on", true);
            setting.addFileWatchType(dir + "/on", ".txt");

            Assert.True(setting.activateUserSetting());
            ObmeTor watcher = Assert.Single(setting.fileWatcher);
            // Stops the watchers before the assert, so a failure leaves none running.
            setting.deactivateUserSetting();
            // The path comes back lower-cased.
            Assert.Equal(dir.ToLower() + "/on", watcher.watchPath);
        }
    }
}
