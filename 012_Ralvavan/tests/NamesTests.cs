/*
 * Tests for Names and ConnectionString, which load the engine list once, in their static state.
 * EnginesFixture runs once for the class. It puts four engine rows in place, forces both static
 * constructors while they are there, and then restores the settings file. Every test after that
 * reads only the loaded state. The expected connection strings rely on the exact rows the fixture
 * writes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.CompilerServices;
using Ralvavan.SQL;
using Xunit;

namespace Ralvavan.Tests
{
    /// <summary>
    /// Puts this test's engine rows into the settings file of the running EnumDb stand-in
    /// ($ENUMDB_SETTINGS, set by stubs/EnumDb/ci-start.sh), lets Names and ConnectionString load
    /// them through the service (their static RalvavanTypes), then puts the file back.
    /// </summary>
    public class EnginesFixture
    {
        /// <summary>
        /// The folder is never created; only its directory name is used, in the expected vistaDB
        /// connection string.
        /// </summary>
        public readonly string VistaFile = Path.Combine(Path.GetTempPath(), "ralv" + Guid.NewGuid().ToString("N"), "pcsecretary.vdb3");

        public EnginesFixture()
        {
            string settings = Environment.GetEnvironmentVariable("ENUMDB_SETTINGS");
            Assert.False(string.IsNullOrEmpty(settings), "ENUMDB_SETTINGS is not set: source stubs/EnumDb/ci-start.sh first");
            string saved = File.ReadAllText(settings);
            try
            {
                // Each line is an engine, a prefix, a site URL and a connection string. The fourth
                // line repeats sql2005 so the tests can check that the first row of an engine wins
                // and that the engine is listed only once.
                File.WriteAllText(settings,
                    "sql2005|pcsec5|http://localhost:10131/|Data Source=127.0.0.1,14330;User ID=sa;Initial Catalog=PCSecretary\n" +
                    "VistaDB|pcsecv|http://localhost:10132/|Data Source=" + VistaFile + ";Open Mode=NonexclusiveReadWrite\n" +
                    "sql2000|pcsec0|http://localhost:10130/|Persist Security Info=False;User ID=sa;database=PCSecretary;server=127.0.0.1,14330;Connect Timeout=30\n" +
                    "sql2005|second|http://localhost:10133/|Data Source=127.0.0.1,14331;Initial Catalog=Other\n");
                // A static constructor runs at most once per type in a process, so the rows must
                // already be in the file here. If the type was initialized earlier, this call does
                // nothing and the earlier rows stay loaded.
                RuntimeHelpers.RunClassConstructor(typeof(Names).TypeHandle);
                RuntimeHelpers.RunClassConstructor(typeof(ConnectionString).TypeHandle);
            }
            finally
            {
                // The original file is restored even if loading throws.
                File.WriteAllText(settings, saved);
            }
        }
    }

    public class NamesTests : IClassFixture<EnginesFixture>
    {
        readonly EnginesFixture engines;

        public NamesTests(EnginesFixture engines)
        {
            this.engines = engines;
        }

        [Fact]
        public void InstalledList_lists_each_engine_of_the_service_once_in_its_order()
        {
            // The order is the order of first appearance, and the repeated sql2005 row adds no
            // second entry. The row written as "VistaDB" maps to sqlTypes.vistaDB.
            Assert.Equal(new List<sqlTypes> { sqlTypes.sql2005, sqlTypes.vistaDB, sqlTypes.sql2000 }, Names.InstalledList);
        }

        [Fact]
        public void getDatabasePrefix_takes_the_first_row_of_the_engine_ignoring_case()
        {
            // The sql2005 prefix is pcsec5 from the first row, not "second". The "VistaDB" row is
            // matched to vistaDB ignoring case.
            Assert.Equal("pcsec5", Names.getDatabasePrefix(sqlTypes.sql2005));
            Assert.Equal("pcsecv", Names.getDatabasePrefix(sqlTypes.vistaDB));
        }

        [Theory]
        [InlineData(sqlTypes.sql2000, "Persist Security Info=False;User ID=sa;database=pcsec12;server=127.0.0.1,14330;Connect Timeout=30")]
        [InlineData(sqlTypes.sql2005, "Data Source=127.0.0.1,14330;User ID=sa;Initial catalog=pcsec12")]
        [InlineData(sqlTypes.vistaDB, "Data Source={0};Open Mode=NonexclusiveReadWrite")]
        public void getString_puts_the_account_database_into_the_engine_connection(sqlTypes type, string expected)
        {
            // Only the vistaDB string has {0}. It becomes the file pcsec12.vdb3 beside VistaFile.
            // The SQL rows swap only the database name: sql2000's database=PCSecretary becomes
            // database=pcsec12, and sql2005's Initial Catalog=PCSecretary becomes "Initial
            // catalog=pcsec12".
            expected = string.Format(expected, Path.Combine(Path.GetDirectoryName(engines.VistaFile), "pcsec12.vdb3"));
            Assert.Equal(expected, ConnectionString.getString(type, "pcsec12"));
        }
    }
}
