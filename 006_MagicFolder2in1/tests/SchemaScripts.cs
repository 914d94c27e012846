// The shipped schema scripts for test data: read from schema/ above the test's folder, and run into a
// SQL Server stand-in database batch by batch (split on GO). Linked into the 010 and 011 tests too.
using System;
using System.Data.SqlClient;
using System.IO;
using Ralvavan.SQL;

namespace TestData
{
    static class SchemaScripts
    {
        public static string Read(string name)
        {
            string d = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(d, "schema", name))) d = Path.GetDirectoryName(d.TrimEnd('/'));
            return File.ReadAllText(Path.Combine(d, "schema", name));
        }

        public static void RunSql(string cs, string script)
        {
            using (var cn = new SqlConnection(cs))
            {
                cn.Open();
                foreach (string batch in script.Split(new[] { "\nGO" }, StringSplitOptions.None))
                    if (batch.Trim().Length > 0) new SqlCommand(batch, cn).ExecuteNonQuery();
            }
        }

        /// <summary>
        /// On the SQL Server stand-in of the engine: its PCSecretary database (made when absent), the account
        /// database pcsec&lt;id&gt; and the user's UserTable row (Ann Lee).
        /// </summary>
        public static void MakeSqlAccount(sqlTypes type, int id, string email)
        {
            string db = Names.getDatabasePrefix(type) + id, baseCs = ConnectionString.getString(type);
            using (var cn = new SqlConnection(ConnectionString.getString(type, "master")))
            {
                cn.Open();
                bool created = true;
                try { new SqlCommand("CREATE DATABASE [" + new SqlConnectionStringBuilder(baseCs).InitialCatalog + "]", cn).ExecuteNonQuery(); }
                catch (SqlException) { created = false; }
                if (created) RunSql(baseCs, Read("PCSecretary.sql"));
                new SqlCommand("CREATE DATABASE [" + db + "]", cn).ExecuteNonQuery();
            }
            RunSql(ConnectionString.getString(type, db), Read("Account.sql"));
            using (var cn = new SqlConnection(baseCs))
            {
                cn.Open();
                var cmd = new SqlCommand("INSERT INTO UserTable(UserID, Email, FirstName, LastName) VALUES (@pID, @pEmail, 'Ann', 'Lee')", cn);
                cmd.Parameters.AddWithValue("@pID", (long)id);
                cmd.Parameters.AddWithValue("@pEmail", email);
                cmd.ExecuteNonQuery();
            }
        }
    }
}
