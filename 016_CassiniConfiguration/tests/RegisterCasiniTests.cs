/*
 * These tests run RegisterCassiniExe's private static Main through reflection and then check what
 * it leaves behind: the site registrations, read back through
 * CassiniRegister.ultiDevCassini_WebServices.GetApplicationUrl, and the appSettings in the
 * web.config under the webServices root. The constructor points CassiniRegister's four static root
 * fields into a fresh temporary folder and unregisters the four site GUIDs. Dispose unregisters
 * them again and deletes the folder, so each test starts with no registrations. MessageBoxes
 * records and answers every modal dialog Main opens, so a dialog never blocks a test and its text
 * can be asserted.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using Microsoft.Win32;
using Xunit;

namespace CassiniConfiguration.Tests
{
    /// <summary>
    /// RegisterCasini.exe's three command forms and 004's registration check, against the Cassini
    /// stand-in. Each test lays its own site folders in a temporary folder and points CassiniRegister's
    /// roots there.
    /// </summary>
    public class RegisterCasiniTests : IDisposable
    {
        /// <summary>
        /// A random name gives each test instance its own folder. The folder only comes into being
        /// when a test lays out files in it, which is why Dispose checks that it exists before
        /// deleting it.
        /// </summary>
        readonly string dir = Path.Combine(Path.GetTempPath(), "regcassini-" + Path.GetRandomFileName());
        /// <summary>
        /// These are the four GUIDs that UnregisterAll clears and that the UnRegister test expects
        /// to find unregistered.
        /// </summary>
        static readonly Guid[] Sites = { CassiniRegister._guid_webServices, CassiniRegister._guid_sql2000,
            CassiniRegister._guid_sql2005, CassiniRegister._guid_vistaDB };

        public RegisterCasiniTests()
        {
            // These are static fields, so the values outlive the test; every constructor sets them
            // again before any test code runs.
            CassiniRegister.ralvavan_webServices = Path.Combine(dir, "enumdb");
            CassiniRegister.ralvavan_root_sql2000 = Path.Combine(dir, "WWWROOT");
            CassiniRegister.ralvavan_root_sql2005 = Path.Combine(dir, "WWWROOT_sql2005");
            CassiniRegister.ralvavan_root_vistaDB = Path.Combine(dir, "WWWROOT_vistaDB");
            // Clears registrations left by an earlier test or run, so every Url lookup starts out
            // null.
            UnregisterAll();
        }

        public void Dispose()
        {
            UnregisterAll();
            if (Directory.Exists(dir)) Directory.Delete(dir, true);
        }

        static void UnregisterAll()
        {
            foreach (Guid g in Sites)
                CassiniRegister.UnregisterApplication(g);
        }

        void LayOutWebServices()
        {
            // HomeDirectory is expected to be this folder with a trailing backslash. The one "old"
            // key must be gone afterwards, because the first test requires exactly seven keys,
            // which shows that appSettings is rebuilt rather than added to.
            Directory.CreateDirectory(Path.Combine(CassiniRegister.ralvavan_webServices, "App_data"));
            File.WriteAllText(Path.Combine(CassiniRegister.ralvavan_webServices, "web.config"),
                "<?xml version=\"1.0\"?><configuration><appSettings><add key=\"old\" value=\"x\" /></appSettings></configuration>");
        }

        static void LayOutSite(string root)
        {
            Directory.CreateDirectory(Path.Combine(root, "admin"));
            File.WriteAllText(Path.Combine(root, "admin", "default.aspx"), "<%@ Page Language=\"C#\" %>");
        }

        static void RunMain(params string[] args)
        {
            // Main is non-public, so it is found with NonPublic. The string array is wrapped in an
            // object array so that it arrives as Main's single argument. An exception thrown by
            // Main reaches the test wrapped in TargetInvocationException.
            typeof(RegisterCassiniExe).GetMethod("Main", BindingFlags.Static | BindingFlags.NonPublic).Invoke(null, new object[] { args });
        }

        static string Url(Guid site)
        {
            // Gives null for a site that is not registered, as the later tests assert.
            return CassiniRegister.ultiDevCassini_WebServices.GetApplicationUrl(site);
        }

        Dictionary<string, string> AppSettings()
        {
            XmlDocument doc = new XmlDocument();
            doc.Load(Path.Combine(CassiniRegister.ralvavan_webServices, "web.config"));
            Dictionary<string, string> keys = new Dictionary<string, string>();
            // Dictionary.Add throws on a repeated key, so a web.config that lists a key twice
            // fails the test here.
            foreach (XmlElement add in doc.SelectNodes("/configuration/appSettings/add"))
                keys.Add(add.GetAttribute("key"), add.GetAttribute("value"));
            return keys;
        }

        [Fact]
        public void NoArgument_RegistersEverySite_RebuildsWebConfig_AndChecksWithoutPrompt()
        {
            LayOutWebServices();
            LayOutSite(CassiniRegister.ralvavan_root_sql2000);
            LayOutSite(CassiniRegister.ralvavan_root_sql2005);
            LayOutSite(CassiniRegister.ralvavan_root_vistaDB);

            // The using block stops the timer before the asserts after it, so later dialogs go
            // unanswered.
            using (MessageBoxes boxes = new MessageBoxes())
            {
                RunMain();
                // An empty list means Main opened no modal form while the timer was watching.
                Assert.Empty(boxes.Shown);
            }

            Assert.Equal("http://localhost:10123/", Url(CassiniRegister._guid_webServices));
            Dictionary<string, string> keys = AppSettings();
            // Assert.Equal compares the keys as an ordered sequence, so the order of the add
            // elements in the file matters.
            Assert.Equal(new[] { "HomeDirectory", "sql2000", "sql2005", "vistadb", "sql2000.Site", "sql2005.Site", "vistadb.Site" }, keys.Keys);
            // The separator is a literal backslash, not Path.Combine, so this assert expects the
            // Windows form of the path.
            Assert.Equal(CassiniRegister.ralvavan_webServices + @"\App_data\", keys["HomeDirectory"]);
            // Each engine key holds its site root, and each ".Site" key holds the registered URL
            // of that site.
            Assert.Equal(CassiniRegister.ralvavan_root_sql2005, keys["sql2005"]);
            Assert.StartsWith("http://localhost:", keys["sql2000.Site"]);
            Assert.Equal(Url(CassiniRegister._guid_sql2000), keys["sql2000.Site"]);
            Assert.Equal(Url(CassiniRegister._guid_sql2005), keys["sql2005.Site"]);
            Assert.Equal(Url(CassiniRegister._guid_vistaDB), keys["vistadb.Site"]);
        }

        [Fact]
        public void RootArgument_RegistersSql2000AtThatRoot()
        {
            LayOutWebServices();
            string root = Path.Combine(dir, "elsewhere");
            LayOutSite(root);

            using (MessageBoxes boxes = new MessageBoxes())
            {
                RunMain(root);
                Assert.Empty(boxes.Shown);
            }

            // With a path argument, the sql2000 application is registered at that path instead of
            // ralvavan_root_sql2000, and no other site is registered.
            Assert.Equal(root, CassiniRegister.findApplication().PhysicalPath);
            Assert.Equal("RALVAVAN Server-sql2000", CassiniRegister.ApplicationName());
            Assert.Equal(root, AppSettings()["sql2000"]);
            Assert.Equal(Url(CassiniRegister._guid_sql2000), AppSettings()["sql2000.Site"]);
            Assert.Null(Url(CassiniRegister._guid_sql2005));
        }

        [Fact]
        public void Unregister_RemovesEverySite_AndPointsTheClientOnline()
        {
            LayOutWebServices();
            LayOutSite(CassiniRegister.ralvavan_root_sql2000);
            LayOutSite(CassiniRegister.ralvavan_root_sql2005);
            LayOutSite(CassiniRegister.ralvavan_root_vistaDB);
            // The sites are registered directly rather than through Main, so this test exercises
            // only the UnRegister form.
            CassiniRegister.register_webservices();
            CassiniRegister.register_sql2000();
            CassiniRegister.register_sql2005();
            CassiniRegister.register_vistaDB();
            Assert.NotNull(Url(CassiniRegister._guid_vistaDB));
            // This is the real current-user registry key. CreateSubKey opens it, or creates it if
            // missing. The old value is restored in the finally block so the test leaves the
            // registry as it found it.
            RegistryKey key = Registry.CurrentUser.CreateSubKey(@"Software\Ralvavan\PCSecretary");
            object before = key.GetValue("ServerLocation");
            try
            {
                RunMain("UnRegister");
                foreach (Guid g in Sites)
                    Assert.Null(Url(g));
                Assert.Equal("http://albums.example/admin/", key.GetValue("ServerLocation"));
            }
            finally
            {
                // With false, DeleteValue does not throw when the value is already absent.
                if (before == null) key.DeleteValue("ServerLocation", false);
                else key.SetValue("ServerLocation", before);
                key.Close();
            }
        }

        [Fact]
        public void AFailedFirstPass_PromptsOnce_WhenTheRestartAndRetryRegister()
        {
            Directory.CreateDirectory(CassiniRegister.ralvavan_webServices);
            // An empty file is not loadable XML, so the first pass over this web.config fails.
            File.WriteAllText(Path.Combine(CassiniRegister.ralvavan_webServices, "web.config"), "");
            CassiniRegister.register_webservices();

            using (MessageBoxes boxes = new MessageBoxes())
            {
                // Answer runs before the text is added to Shown, so the first message containing
                // that marker is answered Yes and any later one No. Every other dialog gets No.
                boxes.Answer = text => text.Contains("#0805310620") && !boxes.Shown.Exists(t => t.Contains("#0805310620")) ? DialogResult.Yes : DialogResult.No;
                RunMain();
                // Checks that exactly one shown message contains the marker, that is, the retry
                // prompt appeared only once.
                Assert.Single(boxes.Shown, t => t.Contains("#0805310620"));
            }
        }

        [Fact]
        public void Check_IsFalse_ForAPresentSiteThatIsNotRegistered()
        {
            // Only the sql2005 folder exists, and the constructor has unregistered everything, so
            // the check must fail on that site alone and show exactly one message.
            LayOutSite(CassiniRegister.ralvavan_root_sql2005);
            using (MessageBoxes boxes = new MessageBoxes())
            {
                Assert.False(CassiniRegister.checkCassiniRegistration());
                Assert.Equal(new[] { "RALVAVAN SQL 2005 Server is not yet registered." }, boxes.Shown);
            }
        }
    }

    /// <summary>Answers each message box the code shows (No unless told otherwise) and keeps its text.</summary>
    sealed class MessageBoxes : IDisposable
    {
        public readonly List<string> Shown = new List<string>();
        public Func<string, DialogResult> Answer = text => DialogResult.No;
        /// <summary>
        /// This is a Windows Forms timer, so its ticks run on the test thread inside the message
        /// loop of any modal dialog, which is the only time they can fire during Main.
        /// </summary>
        readonly Timer timer = new Timer();

        public MessageBoxes()
        {
            timer.Interval = 100;
            timer.Tick += delegate
            {
                foreach (Form f in Application.OpenForms)
                    if (f.Modal)
                    {
                        // If the dialog's type has a private msgbox_text field, that text is
                        // recorded; otherwise the form's caption is.
                        FieldInfo text = f.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic);
                        string shown = text != null ? (string)text.GetValue(f) : f.Text;
                        // Setting DialogResult on a modally shown form closes it, returning that
                        // result to the code that showed it.
                        f.DialogResult = Answer(shown);
                        Shown.Add(shown);
                        // Only one modal form is handled per tick; a dialog nested under it waits
                        // for the next 100 ms tick.
                        break;
                    }
            };
            timer.Start();
        }

        public void Dispose()
        {
            timer.Dispose();
        }
    }
}
