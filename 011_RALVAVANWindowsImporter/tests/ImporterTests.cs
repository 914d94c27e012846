// The importer's jobs through fmMain as the program joins them: "Browse a Folder" scans the tree with
// FileExtractor into a report under %LOCALAPPDATA%\RALVAVAN (XDG_DATA_HOME here), the completion prompt leads
// to the AccountName dialog and Upload runs UploadToRalvavan.Send into a VistaDB account made for the test
// (engines from the EnumDb stand-in); stop; Favorites; view; then the dialog's own checks. A timer on the
// form thread answers the modal windows (message boxes, folder dialog, account dialog) and keeps their texts.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using System.Xml.XPath;
using MagicFolderCreator;
using Ralvavan.SQL;
using VistaDB;
using VistaDB.Provider;
using TestData;
using Xunit;
using MagicFolder2in1 = MagicFolder_2in1.MagicFolder_2in1;

namespace RALVAVAN.WindowsImporter.Tests
{
    public class ImporterJobs : IDisposable
    {
        /// <summary>
        /// Covers public and private, instance and static members, so reflection reaches the form's
        /// and dialogs' private fields and UploadToRalvavan's static event fields.
        /// </summary>
        const BindingFlags Any = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static;
        /// <summary>
        /// Each test instance gets its own folder, named "imp" plus ten hex digits of a new GUID.
        /// Dispose deletes it recursively, together with the scanned tree, the report folder and
        /// any fake notepad inside it.
        /// </summary>
        readonly string dir = Path.Combine(Path.GetTempPath(), "imp" + Guid.NewGuid().ToString("N").Substring(0, 10));
        readonly string root;
        /// <summary>
        /// Every message-box text the timer answered, in the order shown; the asserts check its
        /// count and contents.
        /// </summary>
        readonly List<string> texts = new List<string>();
        /// <summary>
        /// Lets a dialog that stays open across several ticks be handled only once. The
        /// account-dialog test adds its own dialog here so the timer leaves it alone.
        /// </summary>
        readonly HashSet<Form> answered = new HashSet<Form>();
        /// <summary>
        /// A WinForms timer ticks on the form thread, and only while that thread pumps messages,
        /// which WaitFor and any modal loop do.
        /// </summary>
        readonly System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 50 };
        /// <summary>
        /// By default every message box is answered No; a test replaces this before opening the
        /// form.
        /// </summary>
        Func<string, DialogResult> answer = t => DialogResult.No;
        /// <summary>
        /// Runs first on each tick; the stop test uses it to post the second click.
        /// </summary>
        Action onTick = () => { };
        string email, account, accountFile;
        fmMain form;

        public ImporterJobs()
        {
            // The tree has four folders: Docs, Letters, Letters/Old and Photos. It has three
            // files, one each in Docs, Letters and Letters/Old. The asserts on 4 folders and 3
            // files come from this.
            root = Path.Combine(dir, "Docs");
            foreach (string d in new[] { "Letters/Old", "Photos" }) Directory.CreateDirectory(Path.Combine(root, d));
            foreach (string f in new[] { "readme.txt", "Letters/a.txt", "Letters/Old/b.txt" }) File.WriteAllText(Path.Combine(root, f), f);
            // Report() looks for reports under dir/appdata/RALVAVAN, so the application data
            // folder is pointed at dir.
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(dir, "appdata"));
            // The account and engine are static, so they are cleared here; a value left by an
            // earlier test would otherwise change the prompt text and skip the account dialog.
            fmMain.RALVAVAN_Account = fmMain.RALVAVAN_Engine = "";
            fmMain.userSelectedFolder = root;
            timer.Tick += Answer;
            timer.Start();
        }

        /// <summary>Message boxes get answer(text); the folder dialog OK; the account dialog vistaDB and the test's account.</summary>
        void Answer(object sender, EventArgs e)
        {
            onTick();
            // OpenForms is copied first because answering a form can close it and change the
            // collection during the loop.
            foreach (Form f in Application.OpenForms.Cast<Form>().ToList())
            {
                // Hidden forms, which are not yet shown or are closing, are skipped.
                if (!f.Visible || answered.Contains(f)) continue;
                if (f.GetType().Name == "MessageBoxForm")
                {
                    answered.Add(f);
                    // The text is read from MessageBoxForm's private msgbox_text field, so this
                    // works only where the message box is a form of that type with that field.
                    string text = (string)f.GetType().GetField("msgbox_text", Any).GetValue(f);
                    texts.Add(text);
                    // Setting DialogResult on a modal form ends its ShowDialog with that result.
                    f.DialogResult = answer(text);
                }
                else if (f is AccountName)
                {
                    answered.Add(f);
                    // The engine is set before the account. The account is then picked by the
                    // prefix email plus a space, matching the "email  (ID...)" entry that
                    // MakeAccount builds.
                    Field<ComboBox>(f, "comboBox_engine").SelectedItem = "vistaDB";
                    ComboBox accounts = Field<ComboBox>(f, "comboBox_account");
                    accounts.SelectedItem = accounts.Items.Cast<string>().First(a => a.StartsWith(email + " "));
                    // The click is posted so it runs after this tick handler returns, not inside
                    // the loop.
                    f.BeginInvoke(new MethodInvoker(Field<Button>(f, "button1").PerformClick));
                }
                else if (f.Modal)
                {
                    // Any other modal form, such as the folder browser, is accepted with OK.
                    f.DialogResult = DialogResult.OK;
                }
            }
        }

        static T Field<T>(object o, string name)
        {
            return (T)o.GetType().GetField(name, Any).GetValue(o);
        }

        /// <summary>
        /// DoEvents keeps the timer and the form's handlers running on this thread while it polls.
        /// The final assert turns a timeout into a failed test with the message "timed out".
        /// </summary>
        static void WaitFor(Func<bool> done, int seconds = 60)
        {
            Stopwatch sw = Stopwatch.StartNew();
            while (!done() && sw.Elapsed.TotalSeconds < seconds)
            {
                Application.DoEvents();
                Thread.Sleep(20);
            }
            Assert.True(done(), "timed out");
        }

        /// <summary>A UserTable row with a new e-mail in the VistaDB PCSecretary file and its account file pcsec&lt;UserID&gt;.</summary>
        void MakeAccount()
        {
            // A fresh e-mail lets the account dialog and cleanup find only this test's row.
            email = "imp" + Guid.NewGuid().ToString("N").Substring(0, 10) + "@test.local";
            // Next's upper bound is exclusive, so the id is in 100000..99999999. The id is both
            // the UserID and the suffix of the account database name.
            long id = new Random().Next(100000, 99999999);
            string baseCs = ConnectionString.getString(sqlTypes.vistaDB);
            string main = new VistaDBConnection(baseCs).DataSource;
            // The main PCSecretary file is built from its script only when it is missing; an
            // existing file is reused.
            if (!File.Exists(main)) SqlCore.TSqlBatch.RunScript(main, SchemaScripts.Read("PCSecretary.sql"));
            // The account file's name is the engine's database prefix followed by the id. It is
            // built from Account.sql each time, and Dispose deletes it.
            accountFile = new VistaDBConnection(ConnectionString.getString(sqlTypes.vistaDB, Names.getDatabasePrefix(sqlTypes.vistaDB) + id)).DataSource;
            SqlCore.TSqlBatch.RunScript(accountFile, SchemaScripts.Read("Account.sql"));
            Sql("INSERT INTO UserTable(UserID, Email, FirstName, LastName) VALUES (@pID, @pEmail, 'Ann', 'Lee')", id);
            // The same text, with two spaces before the parenthesis, is used to open the account
            // through MagicFolder2in1 and to pick it in the dialog.
            account = email + "  (ID" + id + ": Ann Lee)";
        }

        void Sql(string sql, long id)
        {
            // Both parameters are always bound, even when the statement uses only one; the DELETE
            // passes 0 for the id.
            using (var cn = new VistaDBConnection(ConnectionString.getString(sqlTypes.vistaDB)))
            {
                cn.Open();
                var cmd = new VistaDBCommand(sql, cn);
                cmd.Parameters.Add("@pID", VistaDBType.BigInt).Value = id;
                cmd.Parameters.Add("@pEmail", VistaDBType.NVarChar, 255).Value = email;
                cmd.ExecuteNonQuery();
            }
        }

        public void Dispose()
        {
            // The timer is stopped first, so no dialog is answered during teardown.
            timer.Dispose();
            if (form != null)
            {
                // Waits up to 30 s for the form's worker thread, so the upload cannot still be
                // using the database or the files deleted below.
                Thread worker = Field<Thread>(form, "m_WorkerThread");
                if (worker != null) WaitFor(() => !worker.IsAlive, 30);
                // the form's handlers leave the upload's static events with it
                foreach (string ev in new[] { "magicFolderUploadingEvent", "magicFolderUploading_ErrorEvent", "magicFolderUploadingCompleteEvent" })
                {
                    // Only handlers whose target is this form are removed; the other subscribers
                    // of the static event stay.
                    FieldInfo fi = typeof(UploadToRalvavan).GetField(ev, Any);
                    Delegate d = (Delegate)fi.GetValue(null);
                    foreach (Delegate h in d.GetInvocationList()) if (h.Target == form) d = Delegate.Remove(d, h);
                    fi.SetValue(null, d);
                }
                form.Dispose();
            }
            // The user row is found by its e-mail. The folder is deleted last, after the account
            // file.
            if (email != null) Sql("DELETE FROM UserTable WHERE Email=@pEmail", 0);
            if (accountFile != null) File.Delete(accountFile);
            Directory.Delete(dir, true);
        }

        fmMain Open()
        {
            form = new fmMain();
            form.Show();
            // Lets the form's load and show handlers run before a test clicks anything.
            Application.DoEvents();
            return form;
        }

        void Click(string button)
        {
            // PerformClick runs the button's handler at once, on this thread.
            Field<Button>(form, button).PerformClick();
        }

        string Progress
        {
            // The form writes scan and upload progress to this label, and the tests poll its text.
            get { return Field<Label>(form, "lblProcessedInformation").Text; }
        }

        string[] Report()
        {
            // GetFiles throws if the folder is missing, so the Favorites test checks that the
            // folder does not exist instead.
            return Directory.GetFiles(Path.Combine(dir, "appdata", "RALVAVAN"), "*.xml");
        }

        static string[] Found(ArrayList results, string type)
        {
            Assert.NotNull(results);
            // Results are sorted so the comparison with the expected arrays ignores the order the
            // database returns them in.
            return results.Cast<object>().Select(MagicFolder2in1.convertMagicFileType)
                .Where(f => f.Type == type).Select(f => f.Path).OrderBy(p => p).ToArray();
        }

        [Fact]
        public void FolderScanIsUploadedAsFoldersAfterTheAccountDialog()
        {
            MakeAccount();
            // With no account preset, answering Yes to the scan prompt leads to the account
            // dialog, which the timer fills in.
            answer = t => DialogResult.Yes;
            Open();
            Click("btnChooseFolder");
            WaitFor(() => Progress.Contains("********** Complete Uploading **********"));

            // There is a single message box, and its text names no account because none was set
            // before the scan.
            Assert.Equal("Complete the folders scan inside \"" + root + "\". Continue to upload to RALVAVAN database?", texts.Single());
            Assert.Equal(email, fmMain.RALVAVAN_Account);
            Assert.Equal("vistaDB", fmMain.RALVAVAN_Engine);
            XPathNavigator xml = new XPathDocument(Report().Single()).CreateNavigator();
            // All four folders are listed. There are no file entries, because the default scan
            // writes folders only.
            Assert.Equal(4, xml.Select("/magicfolders/folder").Count);
            // The topics run from the scanned folder down: Docs, Letters, Old.
            Assert.Equal("Docs Letters Old", string.Join(" ", xml.Select("/magicfolders/folder[path='" + root + "/Letters/Old']/topic").Cast<XPathNavigator>().Select(n => n.Value)));
            Assert.Equal(0, xml.Select("//file").Count);
            // the VistaDB back end answers paths in lower case
            var mf = new MagicFolder2in1(sqlTypes.vistaDB, account);
            Assert.Equal(new[] { root, root + "/Letters", root + "/Letters/Old", root + "/Photos" }.Select(p => p.ToLower()),
                Found(mf.SearchFoldersInDatabase(dir, new BackgroundWorker { WorkerReportsProgress = true }, new DoWorkEventArgs(null)), "folder"));
        }

        [Fact]
        public void AllFilesScanUploadsTheFilesIntoTheChosenAccount()
        {
            MakeAccount();
            // With the account preset, the prompt names it and no account dialog is expected.
            fmMain.RALVAVAN_Account = email;
            fmMain.RALVAVAN_Engine = "vistaDB";
            answer = t => DialogResult.Yes;
            Open();
            // Switches the scan to one that also lists files.
            Field<RadioButton>(form, "radioButton_All").Checked = true;
            Click("btnChooseFolder");
            WaitFor(() => Progress.Contains("Complete Uploading"));

            Assert.Equal("Complete the folders scan inside \"" + root + "\". Continue to upload to RALVAVAN database, account: " + email + "?", texts.Single());
            // In the report's order (Docs, Letters, Letters/Old, Photos), Letters/Old is third of
            // four and holds one file, b.txt.
            Assert.StartsWith("Uploading the folder:\n" + root + "/Letters/Old\n\n   Folders: 3 of 4\n   Files in the last folder: 1", Progress);
            var mf = new MagicFolder2in1(sqlTypes.vistaDB, account);
            // The three files come back with full paths in lower case, sorted.
            Assert.Equal(new[] { root + "/Letters/a.txt", root + "/Letters/Old/b.txt", root + "/readme.txt" }.Select(p => p.ToLower()),
                Found(mf.SearchFilesWithinAFolder(root + "/"), "file"));
        }

        [Fact]
        public void StopEndsTheScanWithAnInterruptedPartialReport()
        {
            // Adds 30 folders with 30 sub-folders each: 4 + 30 + 900 = 934 folders in all. This
            // keeps the scan running long enough to be stopped.
            for (int i = 0; i < 30; i++)
                for (int j = 0; j < 30; j++) Directory.CreateDirectory(Path.Combine(root, "d" + i, "e" + j));
            // The wait prompt is answered Yes and the termination notice OK. The final upload
            // prompt gets No, so nothing is uploaded.
            answer = t => t.StartsWith("Need to wait") ? DialogResult.Yes : t.StartsWith("Termination") ? DialogResult.OK : DialogResult.No;
            Open();
            // the second click comes from the timer once progress shows: the scan fills the form's queue while it runs
            bool armed = true;
            onTick = () =>
            {
                // armed makes the second click fire only once, the first time the " folders are
                // found" text appears.
                if (armed && Progress.Contains(" folders are found"))
                {
                    armed = false;
                    form.BeginInvoke(new MethodInvoker(Field<Button>(form, "btnChooseFolder").PerformClick));
                }
            };
            Click("btnChooseFolder");
            // The three message boxes are the wait prompt, the termination notice and the final
            // prompt, which is the last one.
            WaitFor(() => texts.Count == 3);

            Assert.Equal("Interrupted!!! Not complete the folders scan inside \"" + root + "\". Continue to upload to RALVAVAN database?", texts.Last());
            int folders = new XPathDocument(Report().Single()).CreateNavigator().Select("/magicfolders/folder").Count;
            // A report must hold at least the first folder and fewer than all 934; 933 is the
            // largest partial count.
            Assert.InRange(folders, 1, 933);
            // Waits for the worker thread so teardown does not race it.
            WaitFor(() => !Field<Thread>(form, "m_WorkerThread").IsAlive);
        }

        [Fact]
        public void FavoritesScanStopsWhenTheFolderCannotBeReached()
        {
            Open();
            Click("button_IE");
            // With no favorites folder set, the expected text names an empty path.
            WaitFor(() => texts.Count > 0);
            // The pause gives any second dialog or worker thread time to appear before the asserts
            // that there is none.
            Thread.Sleep(300);

            Assert.Equal("Unable to access your favorite folder at \"\".", texts.Single());
            Assert.Null(Field<Thread>(form, "m_WorkerThread"));
            // No report folder may be created for a scan that never started.
            Assert.False(Directory.Exists(Path.Combine(dir, "appdata", "RALVAVAN")));
        }

        [Fact]
        public void ViewReportOpensItWithNotepadOfSystemRoot()
        {
            // The fake notepad is a shell script that writes its arguments to viewed. It sits in
            // dir/system32 because SystemRoot is pointed at dir.
            string viewed = Path.Combine(dir, "viewed"), notepad = Path.Combine(dir, "system32", "notepad.exe");
            Directory.CreateDirectory(Path.GetDirectoryName(notepad));
            File.WriteAllText(notepad, "#!/bin/sh\necho \"$@\" > '" + viewed + "'\n");
            // The script has to be executable to be started as notepad.exe.
            Process.Start("chmod", "+x " + notepad).WaitForExit();
            string systemRoot = Environment.GetEnvironmentVariable("SystemRoot");
            // Environment variables are process-wide, so the original SystemRoot is put back in
            // finally.
            Environment.SetEnvironmentVariable("SystemRoot", dir);
            try
            {
                // Any existing file will do as the report to view.
                Open().xmlFilename = Path.Combine(root, "readme.txt");
                // The click handler is invoked by reflection with a null sender.
                typeof(fmMain).GetMethod("lblXmlFilename_Click", Any).Invoke(form, new object[] { null, EventArgs.Empty });
                WaitFor(() => File.Exists(viewed) && File.ReadAllText(viewed).Length > 0, 20);
            }
            finally { Environment.SetEnvironmentVariable("SystemRoot", systemRoot); }
            // echo adds a newline, so the file holds the path followed by "\n".
            Assert.Equal(Path.Combine(root, "readme.txt") + "\n", File.ReadAllText(viewed));
        }

        [Fact]
        public void AccountDialogRefusesAMissingEngineOrAccountAndStripsTheName()
        {
            // MakeAccount gives the account combo box an entry to pick.
            MakeAccount();
            var dlg = new AccountName();
            // Marking the dialog as answered keeps the timer from filling it in; its message boxes
            // are still answered with the default No.
            answered.Add(dlg);
            dlg.Show();
            Button submit = Field<Button>(dlg, "button1");
            // Clicking with nothing chosen shows the first message, and cancel stays set.
            submit.PerformClick();
            Assert.True(dlg.cancel);
            Field<ComboBox>(dlg, "comboBox_engine").SelectedItem = "vistaDB";
            submit.PerformClick();
            // With an engine but no account, the second message appears and the dialog stays open.
            Assert.True(dlg.cancel && dlg.Visible);
            ComboBox accounts = Field<ComboBox>(dlg, "comboBox_account");
            accounts.SelectedItem = account;
            submit.PerformClick();

            // Exactly these two messages, in this order.
            Assert.Equal(new[] { "You need to select a database engine type.", "You need to select an account." }, texts);
            Assert.False(dlg.cancel || dlg.Visible);
            // The stored account name is the e-mail alone, without the "  (ID...)" part of the
            // list entry.
            Assert.Equal(email, dlg.UserEnter_accountName);
            Assert.Equal("vistaDB", dlg.UserEnter_EngineType);
            dlg.Dispose();
        }
    }
}
