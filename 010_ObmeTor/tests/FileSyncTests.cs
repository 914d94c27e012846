// The File Sync jobs through Form1 as Main joins it (a hidden form with its Load run, on its own UI
// thread), against the EnumDb and SQL Server stand-ins: a file event reaches the history, the list and
// the chosen account; database search; folder update; removal from the extension library. Settings,
// history and watched folder are in a temp folder.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Remoting.Channels;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace ObmeTor.Tests
{
    /// <summary>
    /// One shared form for the tests below, built as Main builds it for noshow, with its own temp
    /// folder and a fresh account used for both upload and search.
    /// </summary>
    public class FormFixture : IDisposable
    {
        public Form1 Form;
        /// <summary>
        /// A random suffix gives each fixture its own folder, so settings, history and watched
        /// files never collide between runs.
        /// </summary>
        public readonly string Dir = "/tmp/fs" + Guid.NewGuid().ToString("N").Substring(0, 10);
        public readonly string Account;

        public FormFixture()
        {
            Accounts.WatchMessageBoxes();
            Directory.CreateDirectory(Dir + "/watch");
            Account = Accounts.Make();
            // The static file paths must be set before Form1 is built and loaded, since Load reads
            // the config from there.
            Form1.configFileName = Dir + "/RALVAVAN Watcher.config";
            Form1.LogFileName = Dir + "/watch.log";
            ObmeTor.HistoryFileName = Dir + "/history.xml";
            // One checked folder watching only .txt, with the same account and engine for upload
            // and search.
            File.WriteAllText(Form1.configFileName, "<SQL SQLType=\"sql2000\" SQLType_Search=\"sql2000\" SQLAccount=\"" + Account
                + "\" SQLAccount_search=\"" + Account + "\"><Watcher FileLibrary=\".txt\"><Folder Path=\"" + Dir + "/watch\" Types=\".txt\" Checked=\"true\"/></Watcher></SQL>");
            var ready = new ManualResetEvent(false);
            var ui = new Thread(() =>
            {
                Form = new Form1();
                // Reading Handle creates the window without showing it, so Invoke can reach this
                // thread later.
                IntPtr handle = Form.Handle;
                Form.Form1_Load(Form, EventArgs.Empty);
                ready.Set();
                // A message loop with no main form keeps the thread alive for Invoke until Dispose
                // calls ExitThread.
                Application.Run();
            });
            // Windows Forms needs a single-threaded apartment.
            ui.SetApartmentState(ApartmentState.STA);
            // A background thread cannot keep the test process running if Dispose is never
            // reached.
            ui.IsBackground = true;
            ui.Start();
            // Load starts the watchers and the remoting channel; up to 60 seconds are allowed
            // before the fixture fails.
            Assert.True(ready.WaitOne(60000), "Form1 did not load");
        }

        /// <summary>
        /// Runs the action on the form's thread and blocks until it has finished.
        /// </summary>
        public void Ui(Action a) { Form.Invoke((MethodInvoker)delegate { a(); }); }

        /// <summary>
        /// Reads a private field of the form by name; the cast must match the control's type.
        /// </summary>
        public T Get<T>(string field) { return (T)typeof(Form1).GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(Form); }

        public void Call(string method, params object[] args)
        {
            // With no arguments the handler gets the usual event pair (null sender,
            // EventArgs.Empty).
            Ui(() => typeof(Form1).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(Form, args.Length > 0 ? args : new object[] { null, EventArgs.Empty }));
        }

        /// <summary>
        /// Stops the watchers and frees the form's remoting channel on its own thread before ending
        /// its loop; then the account row and the temp folder are removed.
        /// </summary>
        public void Dispose()
        {
            Ui(() =>
            {
                Form1.userSetting.SQLAccount = "";
                Form1.userSetting.deactivateUserSetting();
                ChannelServices.UnregisterChannel(Form.chan);
                Form.Dispose();
                Application.ExitThread();
            });
            Accounts.Drop(Account);
            Directory.Delete(Dir, true);
        }
    }

    /// <summary>
    /// The class fixture is created once for all tests here, so they share the form, its history
    /// list and the account; tests that depend on the list clear it first.
    /// </summary>
    public class FileSyncJobs : IClassFixture<FormFixture>
    {
        readonly FormFixture fx;
        public FileSyncJobs(FormFixture fx) { this.fx = fx; }

        /// <summary>
        /// Collects one column from every row on the form's thread: column 2 holds the file name,
        /// column 5 the event name.
        /// </summary>
        string[] Files(int column)
        {
            string[] names = null;
            fx.Ui(() => names = fx.Get<ListView>("listView1").Items.Cast<ListViewItem>().Select(i => i.SubItems[column].Text).ToArray());
            return names;
        }

        [Fact]
        public void FileEventGoesToHistoryListAndAccount()
        {
            string file = fx.Dir + "/watch/minutes.txt";
            Thread.Sleep(500); // Mono's watcher starts on its own thread
            File.WriteAllText(file, "minutes of the meeting");

            // The upload is asynchronous, so this polls the account for up to 30 seconds.
            Assert.True(Accounts.WaitFor(() => Accounts.Count(fx.Account, file) == 1), "file not in the account");
            Assert.Equal(1, Accounts.Count(fx.Account, fx.Dir + "/watch", "FolderTable"));
            fx.Call("refresh_Click");
            Assert.Contains("minutes.txt", Files(2));
            // A single write may reach the watcher as a create or as an update, so either name is
            // accepted.
            Assert.Contains(Files(5), e => e == "Create" || e == "Update");
        }

        [Fact]
        public void SearchDatabaseListsMatchingFiles()
        {
            string file = fx.Dir + "/zebra/stripes.txt";
            // The file is put straight into the account; it is never written to disk or watched.
            Accounts.Put(fx.Account, file);
            fx.Ui(() =>
            {
                fx.Get<CheckBox>("checkBoxSearch").Checked = true;
                fx.Get<ComboBox>("comboBox_SqlSelection").SelectedItem = Accounts.Engine;
                fx.Get<ComboBox>("databaseSelection").SelectedItem = fx.Account;
                fx.Get<RadioButton>("radioButton_Files").Checked = true;
                fx.Get<TextBox>("SearchBox").Text = "zebra";
            });
            fx.Call("buttonSearch_Click");

            // Polled, since the search may fill the list after the click handler returns.
            Assert.True(Accounts.WaitFor(() => Files(2).Contains("stripes.txt")), "search result not listed");
            // Turned off again so the other tests on this shared form see the history list.
            fx.Ui(() => fx.Get<CheckBox>("checkBoxSearch").Checked = false);
        }

        [Fact]
        public void FolderUpdateMovesStoredPaths()
        {
            string old = fx.Dir + "/projects", moved = fx.Dir + "/archive/projects";
            // projects2 begins with the same text as the old folder but is a different folder, and
            // must not move.
            Accounts.Put(fx.Account, old, old + "/plan.txt", old + "/sub/notes.txt", fx.Dir + "/projects2/other.txt");
            fx.Ui(() =>
            {
                fx.Get<ComboBox>("comboBox_SQLType_UpdateFolder").SelectedItem = Accounts.Engine;
                fx.Get<ComboBox>("comboBox_Account_UpdateFolder").SelectedItem = fx.Account;
                fx.Get<RichTextBox>("richTextBox_oldpath").Text = old;
                fx.Get<RichTextBox>("richTextBox_newpath").Text = moved;
            });
            fx.Call("button5_Click");

            bool movedWhileUiBusy = false; // the update runs off the UI thread, which stays free for Cancel
            // WaitFor runs inside Invoke, so the form's thread is held for up to 20 seconds; if
            // the update needed that thread, the row could not move in time.
            fx.Ui(() => movedWhileUiBusy = Accounts.WaitFor(() => Accounts.Count(fx.Account, moved + "/plan.txt") == 1, 20));
            Assert.True(movedWhileUiBusy, "the update waited for the UI thread");
            // Each poll reads the message box text through the form's thread.
            Assert.True(Accounts.WaitFor(() =>
            {
                string text = null;
                fx.Ui(() => text = fx.Get<RichTextBox>("richTextBox_processMessage").Text);
                return text == "Process completed.";
            }), "no completion");
            Assert.Equal(1, Accounts.Count(fx.Account, moved + "/plan.txt"));
            Assert.Equal(1, Accounts.Count(fx.Account, moved + "/sub/notes.txt"));
            Assert.Equal(1, Accounts.Count(fx.Account, moved, "FolderTable"));
            Assert.Equal(0, Accounts.Count(fx.Account, old + "/plan.txt"));
            // A path that only starts with the old folder's text, /projects2, keeps its place.
            Assert.Equal(1, Accounts.Count(fx.Account, fx.Dir + "/projects2/other.txt"));
        }

        [Fact]
        public void LibraryRemovesWholeEntries()
        {
            string library = null;
            // On the form's thread, as its confirmation box (answered Yes) is shown from there.
            fx.Ui(() =>
            {
                var setting = new UserSetting(); // the default library: ".txt" first, ".tif" after ".tiff"
                // Entries are removed whole: .tif goes but .tiff, which begins with the same text,
                // stays.
                setting.removeFileTypesLibrary(".txt|.tif");
                library = setting.getFileTypesLibrary;
            });
            // The expected library drops ".txt|" from the front and collapses "|.tif|" to "|";
            // this relies on .tif being neither first nor last.
            Assert.Equal(ObmeTor.DefaultFileTypes.Replace(".txt|", "").Replace("|.tif|", "|"), library);
        }

        [Fact]
        public void RecentFilesNewestFirst()
        {
            var history = new List<EnrollFiles>();
            // Ages of 15, 2 and 100 minutes; newest first gives m2, m15, m100, while plain text
            // order would put m100 first.
            foreach (int minutes in new[] { 15, 2, 100 })
                history.Add(new EnrollFiles { path = fx.Dir + "/watch/m" + minutes + ".txt", oldPath = "", time = DateTime.Now.AddMinutes(-minutes), eventType = 3 });
            // Clears the shared history so only these three rows are listed.
            fx.Call("clearButton_Click");
            fx.Ui(() => Form1.userSetting.fileWatcher[0].fileList = history);
            fx.Call("FileSyncRemotable_showUIEvent", true); // shown as a remote showUI does, so the lists have handles
            fx.Call("refresh_Click");
            string[] shown = Files(2);
            // Hidden again, as the other tests expect.
            fx.Call("FileSyncRemotable_showUIEvent", false);
            Assert.Equal(new[] { "m2.txt", "m15.txt", "m100.txt" }, shown);
        }

        [Fact]
        public void OpenAndFindTargetStartExplorerWithTheItem()
        {
            string file = fx.Dir + "/watch/agenda.txt";
            File.WriteAllText(file, "agenda");
            fx.Call("clearButton_Click");
            fx.Ui(() => Form1.userSetting.fileWatcher[0].fileList = new List<EnrollFiles> { new EnrollFiles { path = file, oldPath = "", time = DateTime.Now, eventType = 3 } });
            fx.Call("FileSyncRemotable_showUIEvent", true);
            fx.Call("refresh_Click");
            fx.Ui(() => fx.Get<ListView>("listView1").Items[0].Selected = true);
            // The working directory belongs to the whole process, so it is restored in finally
            // even when a handler throws.
            string cwd = Environment.CurrentDirectory;
            // Started from its folder as the README starts it; explorer.exe (the stand-in) lies there.
            Environment.CurrentDirectory = Path.GetDirectoryName(typeof(Form1).Assembly.Location);
            try
            {
                fx.Call("menuItemOpen_Click");
                fx.Call("menuItemFindTarget_Click");
            }
            finally { Environment.CurrentDirectory = cwd; }
            fx.Call("FileSyncRemotable_showUIEvent", false);

            // Holds the first argument of each explorer.exe process found, without duplicates.
            var explorers = new List<string>();
            // A started process shows its own command line only once it has left the fork.
            Accounts.WaitFor(() =>
            {
                foreach (var p in System.Diagnostics.Process.GetProcesses())
                {
                    string[] cmd;
                    // /proc/<pid>/cmdline separates arguments with NUL bytes: cmd[0] is the
                    // program, cmd[1] its first argument.
                    try { cmd = File.ReadAllText("/proc/" + p.Id + "/cmdline").Split('\0'); }
                    catch (IOException) { continue; } // ended meanwhile
                    if (cmd[0].EndsWith("/explorer.exe")) { if (!explorers.Contains(cmd[1])) explorers.Add(cmd[1]); p.Kill(); }
                }
                // Done once both launches are seen, or after 10 seconds.
                return explorers.Count == 2;
            }, 10);
            Assert.Contains(file, explorers);
            Assert.Contains("/select," + file, explorers);
            // Neither launch may have closed the form the other tests share.
            Assert.False(fx.Form.IsDisposed);
        }
    }
}
