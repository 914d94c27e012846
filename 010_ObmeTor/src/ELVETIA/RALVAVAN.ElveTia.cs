/*
 * Builds a database connection string for one of three database kinds, fixed when the object is
 * constructed, from either the enum or its text form. The string constructor accepts exactly the
 * names that sqlTypesToString returns, so those names round-trip, and any other text falls back to
 * sql2000. getString then maps the stored kind to a fixed string.
 */
using System.Data.SqlClient;
using Ralvavan.SQL;

namespace ELVETIA
{
    class ElveTiaConnectionString
    {
        /// <summary>
        /// Both constructors overwrite this field, so the sql2000 initializer matters only as a
        /// starting value.
        /// </summary>
        private sqlTypes type_ = sqlTypes.sql2000;
        public ElveTiaConnectionString(sqlTypes type)
        {
            type_ = type;
        }

        public ElveTiaConnectionString(string type)
        {
            
            // Matching is exact and case-sensitive, so "sqlTypes.SQL2005" and null both reach
            // default and give sql2000.
            switch (type)
            {

                case "sqlTypes.sql2000":
                    type_ = sqlTypes.sql2000;
                    break;
                case "sqlTypes.sql2005":
                    type_ = sqlTypes.sql2005;
                    break;
                case "sqlTypes.vistaDB":
                    type_ = sqlTypes.vistaDB;
                    break;
                default:
                    type_ = sqlTypes.sql2000;
                    break;
            }

        }

        public string sqlTypesToString(sqlTypes type)
        {

            switch (type)
            {
                case sqlTypes.sql2000:
                    return "sqlTypes.sql2000";

                case sqlTypes.sql2005:
                    return "sqlTypes.sql2005";

                case sqlTypes.vistaDB:
                    return "sqlTypes.vistaDB";

                // An empty string passed back to the string constructor yields sql2000.
                default:
                    return "";
            }


        }

        /// <summary>
        /// sql2005 and a value outside the listed kinds get the same string as sql2000: the local
        /// server with Windows login.
        /// </summary>
        public string getString()
        {
            string conn = null;
            switch (type_)
            {

                case sqlTypes.sql2000:
                    // Windows login to database PCSecretary on the local server, with a 30-second
                    // connect timeout.
                    conn = "Persist Security Info=False;" + "Integrated Security=SSPI;" + "database=PCSecretary;" + "server=(local);Connect Timeout=30; Connection LifeTime=60;";
                    break;
                case sqlTypes.vistaDB:
                    // Unlike the server kinds, this one names a database file opened for shared
                    // read-write access.
                    conn = "Data Source =pcsecretary.vdb3; Open Mode = NonexclusiveReadWrite";
                    break;
                case sqlTypes.sql2005:
                    goto default;
                default:
                    conn = "Persist Security Info=False;" + "Integrated Security=SSPI;" + "database=PCSecretary;" + "server=(local);Connect Timeout=30; Connection LifeTime=60;";
                    break;
            }
            return conn;
        }

    }
}
