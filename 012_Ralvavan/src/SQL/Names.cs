/*
 * Defines the database engine enum with its lowercase text names and converts between them. Names
 * and ConnectionString look engines up in installedEngines.info, whose entries carry an engine
 * name, a database prefix and a connection string, and they match names without regard to case.
 * ConnectionString.getString(type, name) takes the connection string found there and swaps in
 * another database name, in the form each engine uses. ElveTiaConnectionString instead returns
 * fixed local connection strings chosen by engine.
 */
using System;
using System.Collections.Generic;
using Ralvavan.WebServices;

namespace Ralvavan.SQL
{
    /// <summary>
    /// The numbers are set explicitly, and none is 0, the default value of an unset field of this
    /// type.
    /// </summary>
    public enum sqlTypes
    {
        none=0
       ,sql2000=1
       ,sql2005=2
       ,vistaDB=3
    }
    /// <summary>
    /// Lowercase text forms; Registry2 writes these to the registry, and stringToSqlTypes matches
    /// them after lowercasing its input.
    /// </summary>
    public struct sqlTypesList {
	        public const string sql2000="sql2000";
	        public const string sql2005="sql2005";
	        public const string vistadb="vistadb";
	        public const string none="none";
    }

    public class Names
    {
        /// <summary>
        /// Converts a string to sqlTypes , if the string does not correspond 
        /// to any of sqlType values then it returns sqlTypes.none
        /// </summary>
        /// <param name="type">String value that represents sqlType</param>
        /// <returns></returns>
        public static sqlTypes stringToSqlTypes(string type)
        {
            // Input is lowercased before matching, so "VistaDB" maps to vistaDB; a null argument
            // throws on ToLower.
            switch (type.ToLower())
            {
                case sqlTypesList.sql2000:
                    return sqlTypes.sql2000;
                case sqlTypesList.sql2005:
                    return sqlTypes.sql2005;
                case sqlTypesList.vistadb:
                    return sqlTypes.vistaDB;
                default:
                    return sqlTypes.none;
            }
        }

        /// <summary>
        /// Not the exact inverse of stringToSqlTypes: vistaDB comes back as "vistaDB" rather than
        /// the lowercase constant, and none as an empty string, so callers compare its result after
        /// ToLower.
        /// </summary>
        public static string sqlTypesToString(sqlTypes type)
        {
            switch (type)
            {
                case sqlTypes.sql2000:
                    return sqlTypesList.sql2000;
                case sqlTypes.sql2005:
                    return sqlTypesList.sql2005;
                case sqlTypes.vistaDB:
                    return "vistaDB";
                default:
                    return "";
            }
        }

        /// <summary>
        /// returns a List of sqlTypes installed
        /// </summary>
        public static List<sqlTypes> InstalledList
        {
            // Each engine appears once, in the order it is first met in installedEngines.info.
            // Unrecognised engine names map to none, so none can be in the list. The list is empty
            // when installedEngines.info has no entries.
            get
            {
                List<sqlTypes> retList= new List<sqlTypes>();
                if (installedEngines.info.Length < 1)
                    return retList;

                foreach (RalvavanTypes.webList wl in installedEngines.info)
                {
                    sqlTypes eng=stringToSqlTypes(wl.engine);
                    if(!retList.Contains(eng))
                        retList.Add(eng);
                }
                return retList;
            }
        }

        /// <summary>
        /// Shared by every Names member; InstalledList and getDatabasePrefix scan its info array.
        /// </summary>
        static RalvavanTypes installedEngines = new RalvavanTypes();

        /// <summary>
        /// Returns the prefix of the first entry whose engine name equals the type's text ignoring
        /// case, or an empty string when no entry matches. vistaDB matches an entry named "vistadb"
        /// because both sides are lowercased.
        /// </summary>
        public static string getDatabasePrefix(sqlTypes type_)
        {
            if (installedEngines.info.Length > 0)
            {
                foreach (RalvavanTypes.webList wl in installedEngines.info)
                {
                    if (wl.engine.ToLower() == Names.sqlTypesToString(type_).ToLower())
                    {
                        return wl.prefix;
                    }

                }
            }

            return "";
        }


    }

    /// <summary>
    /// Retrieves the connection string of the specified 
    /// server type from the current user's registry 
    /// key installation
    /// </summary>
    public class ConnectionString
    {
        /// <summary>
        /// Per-engine connection strings filled by the constructor.
        /// </summary>
        static string sql2000_Cstring = "";
        static string sql2005_Cstring = "";
        static string vistaDB_Cstring = "";
        /// <summary>
        /// Public and separate from Names.installedEngines; getString reads this one.
        /// </summary>
        public static RalvavanTypes installedEngines = new RalvavanTypes();

        /// <summary>
        /// Copies each entry's connection into the static field for its engine. When an engine
        /// appears more than once the last entry wins, and entries with unknown engine names are
        /// ignored. Because the fields are static, each new instance overwrites them for all
        /// callers.
        /// </summary>
        public ConnectionString()
        {
            if (installedEngines.info.Length < 1)
                return;

            foreach (RalvavanTypes.webList wl in installedEngines.info)
            {
                switch (wl.engine.ToLower())
                {
                    case sqlTypesList.sql2000:
                        sql2000_Cstring = wl.connection;
                        break;
                    case sqlTypesList.sql2005:
                        sql2005_Cstring = wl.connection;
                        break;
                    case sqlTypesList.vistadb:
                        vistaDB_Cstring = wl.connection;
                        break;
                }
            }
        }

        /// <summary>
        /// Returns the stored connection string for the engine with its database name replaced, or
        /// an empty string when nothing is stored or the engine is none.
        /// </summary>
        public static string getString(sqlTypes stype,string databaseName)
        {
            string ret = getString(stype);
            if (ret == null || ret == "")
                return "";

            int posStart = -1;
            int posEnd = -1;
            switch (stype)
            {
                case sqlTypes.sql2000:

                    // For example, "server=(local);database=Old;Timeout=30" gives posStart at
                    // database= and posEnd at the next semicolon, so the result is
                    // "server=(local);database=New;Timeout=30". Without a semicolon the database
                    // part runs to the end of the string. String.Replace swaps every occurrence of
                    // the found text, not only the one at posStart.
                    posStart = ret.ToLower().IndexOf("database=");
                    posEnd = posStart > -1 ? ret.IndexOf(";", posStart) : -1;
                    if (posEnd < 0)//this is the last portion
                        posEnd = ret.Length;
                    if (posStart > -1)
                        ret = ret.Replace(ret.Substring(posStart, posEnd - posStart),
                                        "database=" + databaseName);
                    break;

                case sqlTypes.sql2005:

                    // Matches the tail of a key such as Initial Catalog=, so "Initial
                    // Catalog=Old;..." becomes "Initial catalog=New;..." and the text before
                    // catalog= stays unchanged.
                    posStart = ret.ToLower().IndexOf("catalog=");
                    posEnd = posStart > -1 ? ret.IndexOf(";", posStart) : -1;
                    if (posEnd < 0)//this is the last portion
                        posEnd = ret.Length;
                    if (posStart > -1 && posEnd > -1)
                        ret = ret.Replace(ret.Substring(posStart, posEnd - posStart),
                                        "catalog=" + databaseName);
                    break;

                case sqlTypes.vistaDB:

                    // Replaces the text from pcsecretary up to the next dot, so "Data Source
                    // =pcsecretary.vdb3" with databaseName MyDb gives "Data Source =MyDb.vdb3";
                    // without a later dot the string is returned unchanged.
                    posStart = ret.ToLower().IndexOf("pcsecretary");
                    posEnd = posStart > -1 ? ret.IndexOf(".", posStart) : -1;
                    if (posStart > -1 && posEnd > -1)
                        ret = ret.Replace(ret.Substring(posStart, posEnd - posStart),
                                        databaseName);
                    break;

                default:
                    ret = "";
                    break;

            }
            return ret;
        }


        /// <summary>
        /// Produces the qualified "sqlTypes.x" form that ElveTiaConnectionString's string
        /// constructor accepts, not the registry names from sqlTypesList.
        /// </summary>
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
                default:
                    return "";
            }
        }
        /// <summary>
        /// returns the connection string depends on the selected engine type
        /// </summary>
        /// <returns></returns>
        public static string getString(sqlTypes type_)
        {
            // Uses the first entry whose engine matches the type's text ignoring case, as produced
            // by Names.sqlTypesToString.
            if (installedEngines.info.Length < 1)
                return "";

            foreach (RalvavanTypes.webList wl in installedEngines.info)
            {
                if (wl.engine.ToLower() == Names.sqlTypesToString(type_).ToLower())
                {
                    return wl.connection;
                }
            }
            return "";

        }
    }

    class ElveTiaConnectionString
    {
        /// <summary>
        /// Defaults to sql2000, and the string constructor also falls back to it.
        /// </summary>
        private sqlTypes type_ = sqlTypes.sql2000;

        public ElveTiaConnectionString(sqlTypes type)
        {
            type_ = type;
        }
        /// <summary>
        /// Matching is exact and case-sensitive on the "sqlTypes.x" forms; any other text,
        /// including registry names such as "sql2005", selects sql2000.
        /// </summary>
        public ElveTiaConnectionString(string type)
        {
            switch (type)
            {
                case "sqlTypes.sql2000":
                    this.type_ = sqlTypes.sql2000;
                    return;

                case "sqlTypes.sql2005":
                    this.type_ = sqlTypes.sql2005;
                    return;

                case "sqlTypes.vistaDB":
                    this.type_ = sqlTypes.vistaDB;
                    return;
                default:
                    this.type_ = sqlTypes.sql2000;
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
                default:
                    return "";
            }
        }




        /// <summary>
        /// sql2005, none and unknown types get the same string as sql2000.
        /// </summary>
        public string getString()
        {
            string ret=null;
            switch (this.type_)
            {
                case sqlTypes.sql2000:
                    // Uses Windows integrated authentication against database PCSecretary on the
                    // local server.
                    ret = "Persist Security Info=False;Integrated Security=SSPI;database=PCSecretary;server=(local);Connect Timeout=30; Connection LifeTime=60;";
                    break;
                case sqlTypes.vistaDB:
                    ret = "Data Source =pcsecretary.vdb3; Open Mode = NonexclusiveReadWrite";
                    break;
                case sqlTypes.sql2005:
                    goto default;
                default:
                    ret = "Persist Security Info=False;Integrated Security=SSPI;database=PCSecretary;server=(local);Connect Timeout=30; Connection LifeTime=60;";
                    break;
            }

            return ret;
        }

    }
}
