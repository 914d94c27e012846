/*
 * Tests how Registry2 stores the server type, the server location and each engine's connection
 * string, and how XML.GetValue reads RalvaVanConfig.xml from the client location. Each test writes
 * through the real per-user registry, and Raw reads the stored values back directly so the asserts
 * see the stored form rather than Registry2's view of it. The constructor takes a copy of every
 * value in Touched before a test runs, and Dispose puts that copy back. WriteConfig is the only
 * place that sets tempDir.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Microsoft.Win32;
using Ralvavan.Config;
using Ralvavan.SQL;
using Xunit;

namespace Ralvavan.Tests
{
    /// <summary>
    /// HKCU\Software\Ralvavan\PCSecretary is shared by every program of this user: each test
    /// keeps the values it touches and puts them back afterwards.
    /// </summary>
    public class ConfigTests : IDisposable
    {
        const string Key = @"Software\Ralvavan\PCSecretary";
        /// <summary>
        /// Each entry is a subkey and a value name, and saved holds that value's copy at the same
        /// index. Any new value a test writes has to be added here, or Dispose will not restore it.
        /// </summary>
        static readonly string[][] Touched = {
            new[] { Key, "CurrentServerType" }, new[] { Key, "ServerLocation" }, new[] { Key, "ClientLocation" },
            new[] { Key + @"\sql2000", "ServerLocation" }, new[] { Key + @"\sql2000", "ConnectionString" },
            new[] { Key + @"\sql2005", "ServerLocation" }, new[] { Key + @"\sql2005", "ConnectionString" } };
        readonly List<object> saved = new List<object>();
        string tempDir;

        public ConfigTests()
        {
            // A missing subkey or a missing value both save null, and Dispose deletes such values
            // again.
            foreach (string[] v in Touched)
                using (RegistryKey k = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(v[0]))
                    saved.Add(k == null ? null : k.GetValue(v[1]));
        }

        public void Dispose()
        {
            for (int i = 0; i < Touched.Length; i++)
                using (RegistryKey k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(Touched[i][0]))
                {
                    if (saved[i] == null) k.DeleteValue(Touched[i][1], false);
                    else k.SetValue(Touched[i][1], saved[i]);
                }
            // Only the XML tests call WriteConfig, so tempDir stays null in the registry tests.
            if (tempDir != null) Directory.Delete(tempDir, true);
        }

        /// <summary>
        /// Goes to the registry directly, bypassing Registry2, so the asserts can check the exact
        /// name and subkey under which a value is stored.
        /// </summary>
        static object Raw(string key, string name)
        {
            using (RegistryKey k = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(key))
                return k == null ? null : k.GetValue(name);
        }

        [Fact]
        public void currentServerType_is_stored_by_name_and_read_back_ignoring_case()
        {
            Registry2.currentServerType = sqlTypes.vistaDB;
            // The type is stored as its lower-case name.
            Assert.Equal("vistadb", Raw(Key, "CurrentServerType"));

            // Reading back ignores case: "SQL2005" gives sql2005, and an unknown name such as
            // "MSSQL" gives none.
            Registry2.SetValue(Key, "CurrentServerType", "SQL2005");
            Assert.Equal(sqlTypes.sql2005, Registry2.currentServerType);
            Registry2.SetValue(Key, "CurrentServerType", "MSSQL");
            Assert.Equal(sqlTypes.none, Registry2.currentServerType);
        }

        [Fact]
        public void serverLocation_of_sql2005_goes_to_its_subkey_and_to_the_global_value()
        {
            Registry2.currentServerType = sqlTypes.sql2005;
            // With sql2005 current, this one write is expected to land in the sql2005 subkey and
            // in the top-level value.
            Registry2.serverLocation = "http://localhost:10131/admin/";

            Assert.Equal("http://localhost:10131/admin/", Raw(Key + @"\sql2005", "ServerLocation"));
            Assert.Equal("http://localhost:10131/admin/", Raw(Key, "ServerLocation"));
            Assert.Equal("http://localhost:10131/admin/", Registry2.serverLocation);
        }

        [Fact]
        public void ConnectionString_is_kept_per_engine()
        {
            Registry2.currentServerType = sqlTypes.sql2000;
            // Each engine gets its own subkey. The sql2005 write must not overwrite this value,
            // and switching back to sql2000 reads it again.
            Registry2.ConnectionString = "database=A;server=127.0.0.1,14330";
            Registry2.currentServerType = sqlTypes.sql2005;
            Registry2.ConnectionString = "Data Source=127.0.0.1,14330;Initial Catalog=B";

            Assert.Equal("Data Source=127.0.0.1,14330;Initial Catalog=B", Registry2.ConnectionString);
            Registry2.currentServerType = sqlTypes.sql2000;
            Assert.Equal("database=A;server=127.0.0.1,14330", Registry2.ConnectionString);
        }

        void WriteConfig()
        {
            tempDir = Path.Combine(Path.GetTempPath(), "ralv" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(tempDir);
            File.WriteAllText(Path.Combine(tempDir, "RalvaVanConfig.xml"),
                "<config><server><port>10130</port></server><database><engine>sql2005</engine><prefix>pcsec</prefix></database></config>");
            // The trailing separator is kept because the config file name is expected to be joined
            // straight onto the client location.
            Ralvavan.Config.Registry.clientLocation = tempDir + Path.DirectorySeparatorChar;
        }

        [Fact]
        public void XML_GetValue_reads_the_child_of_the_parent_in_RalvaVanConfig()
        {
            WriteConfig();
            // engine is a child of database, so the call returns its text, sql2005.
            Assert.Equal("sql2005", XML.GetValue("database", "engine"));
        }

        [Fact]
        public void XML_GetValue_does_not_look_past_the_end_of_the_parent()
        {
            WriteConfig();
            // server has no engine child, and the only engine element comes after </server>. The
            // empty result shows the search stops at the end of the parent.
            Assert.Equal("", XML.GetValue("server", "engine"));
        }
    }
}
