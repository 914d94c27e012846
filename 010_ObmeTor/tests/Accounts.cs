// Accounts on the SQL Server stand-in (engine "sql2000" of the EnumDb stand-in): a UserTable row with a
// unique e-mail and its database pcsec<UserID> from schema/Account.sql; and a watch on message boxes,
// which answers each one (Yes, else OK) so that no test waits on a modal box.
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Ralvavan.SQL;
using TestData;
using MagicFolder2in1 = MagicFolder_2in1.MagicFolder_2in1;

namespace ObmeTor.Tests
{
    static class Accounts
    {
        public const string Engine = "sql2000";
        static readonly Random random = new Random();
        public static readonly List<string> Messages = new List<string>();
        static System.Threading.Timer boxWatch;

        public static void WatchMessageBoxes()
        {
            if (boxWatch != null) return;
            boxWatch = new System.Threading.Timer(delegate
            {
                Form[] forms;
                try { forms = Application.OpenForms.Cast<Form>().ToArray(); } catch { return; }
                foreach (Form f in forms.Where(f => f.GetType().Name == "MessageBoxForm"))
                    f.BeginInvoke((MethodInvoker)delegate
                    {
                        FieldInfo text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
                        lock (Messages) Messages.Add(text == null ? f.Text : (string)text.GetValue(f));
                        Button b = f.Controls.OfType<Button>().FirstOrDefault(x => x.Text.Replace("&", "") == "Yes")
                            ?? f.Controls.OfType<Button>().FirstOrDefault(x => x.Text.Replace("&", "") == "OK");
                        if (b != null) b.PerformClick(); else f.Close();
                    });
            }, null, 200, 200);
        }

        /// <summary>A new account; returns it as the program lists it ("email  (IDn: First Last)").</summary>
        public static string Make()
        {
            string email = "fs" + Guid.NewGuid().ToString("N").Substring(0, 10) + "@test.local";
            int id;
            lock (random) id = random.Next(100000, 99999999);
            SchemaScripts.MakeSqlAccount(Names.stringToSqlTypes(Engine), id, email);
            return email + "  (ID" + id + ": Ann Lee)";
        }

        public static void Drop(string account)
        {
            using (var cn = new SqlConnection(ConnectionString.getString(Names.stringToSqlTypes(Engine))))
            {
                cn.Open();
                var cmd = new SqlCommand("DELETE FROM UserTable WHERE Email=@pEmail", cn);
                cmd.Parameters.AddWithValue("@pEmail", account.Substring(0, account.IndexOf(' ')));
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>Files paths into the account under one magic folder, as 006 does.</summary>
        public static void Put(string account, params string[] paths)
        {
            var mf = new MagicFolder2in1(Names.stringToSqlTypes(Engine), account);
            mf.addTopic("seed");
            mf.Save();
            foreach (string p in paths) mf.AddUri(p);
            mf.SaveUriToDatabase();
        }

        /// <summary>How many FileTable (or FolderTable) rows of the account hold the path.</summary>
        public static int Count(string account, string path, string table = "FileTable")
        {
            string cs = new MagicFolder2in1(Names.stringToSqlTypes(Engine), account).getConnectionString();
            using (var cn = new SqlConnection(cs))
            {
                cn.Open();
                var cmd = new SqlCommand("SELECT COUNT(*) FROM " + table + " WHERE Path=@pPath", cn);
                cmd.Parameters.AddWithValue("@pPath", path);
                return Convert.ToInt32(cmd.ExecuteScalar());
            }
        }

        public static bool WaitFor(Func<bool> done, int seconds = 30)
        {
            DateTime end = DateTime.Now.AddSeconds(seconds);
            while (DateTime.Now < end)
            {
                if (done()) return true;
                System.Threading.Thread.Sleep(250);
            }
            return done();
        }

    }
}
