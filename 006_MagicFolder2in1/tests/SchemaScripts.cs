// The shipped schema scripts for test data: read from schema/ above the test's folder, and run into a
// SQL Server stand-in database batch by batch (split on GO). Linked into the 010 and 011 tests too.
using System;
using System.Data.SqlClient;
using System.IO;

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
    }
}
