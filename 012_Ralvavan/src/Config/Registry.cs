/*
 * Keeps the application's folder paths, selected database engine and connection strings as string
 * values in the current user's registry hive, under Software\Ralvavan\PCSecretary. Both classes
 * read through a GetValue that returns an empty string when the key, the value or the read fails.
 * They write through a SetValue that creates the subkey when it is absent. Registry2 keeps the
 * engine in a static field, and serverLocation and ConnectionString use it to pick a per-engine
 * subkey such as ...\sql2005. So currentServerType must be read or assigned before those
 * properties are used, or they act on the sql2000 default.
 */
using System;
using Microsoft.Win32;
using Ralvavan.SQL;

namespace Ralvavan.Config
{
    public class Registry2
    {
        public Ralvavan.SQL.sqlTypes serverType;
        /// <summary>
        /// Holds the key most recently opened by GetValue; every caller shares it, and GetValue's
        /// finally block closes it.
        /// </summary>
        public static Microsoft.Win32.RegistryKey key = null;
        /// <summary>
        /// Cached engine choice read by serverLocation and ConnectionString; only the
        /// currentServerType getter or setter assigns it, so it stays sql2000 until one of them
        /// runs.
        /// </summary>
        static sqlTypes currentServerType_ = sqlTypes.sql2000;

    /// <summary>
    /// Returns the named value of an HKEY_CURRENT_USER subkey as a string, or an empty string when
    /// the subkey or value is missing. The cast throws for a value stored as a non-string type,
    /// such as a DWORD, and that exception is caught, so such a value also yields an empty string.
    /// </summary>
    public static string GetValue(string keyPath, string valueName)
    {
        string ret="";
        try
        {
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath);

            if (key != null)
            {
                if(key.GetValue(valueName)!=null)
                ret = (string)key.GetValue(valueName);
            }
        }
        catch (Exception e)
        {
            string s = e.Message;
        }
        finally
        {
            if(key!=null) key.Close();
        }
        return ret;
        
    }


    /// <summary>
    /// Opens the subkey for write access and, when OpenSubKey returns null, creates it together
    /// with any missing parent keys before writing the string. Exceptions during the write are
    /// caught and dropped, so a caller cannot tell whether the value was stored.
    /// </summary>
    public static void SetValue(string sKeyName, string sName, string sValue)
    {
        RegistryKey oKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sKeyName, true);
        try
        {
            if (oKey == null)
            {
                oKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(sKeyName);
            }

            oKey.SetValue(sName, sValue);
        }
        catch (Exception e)
        {
            string s = e.Message;
        }
        finally
        {
            oKey.Close();
        }
    }

    /// <summary>
    /// Matches the stored CurrentServerType text without regard to case, so "SQL2005" and "sql2005"
    /// both give sql2005. A missing value reads as "" and, like any unknown text, gives none.
    /// Reading also updates the cached field that the other properties use.
    /// </summary>
    public static Ralvavan.SQL.sqlTypes currentServerType
    {
        get
        {
            string ret = Registry2.GetValue(@"Software\Ralvavan\PCSecretary", "CurrentServerType");
            switch (ret.ToLower())
            {
                case "sql2000":
                    currentServerType_ = Ralvavan.SQL.sqlTypes.sql2000;
                    break;
                case "sql2005":
                    currentServerType_ = Ralvavan.SQL.sqlTypes.sql2005;
                    break;
                case "vistadb":
                    currentServerType_ = Ralvavan.SQL.sqlTypes.vistaDB;
                    break;
                default:
                    currentServerType_ = Ralvavan.SQL.sqlTypes.none;
                    break;
            }
            return currentServerType_;
        }
        // Stores the lowercase name from sqlTypesList, so a value written here reads back as the
        // same enum; none is written as "none", which the getter's default maps back to none.
        set
        {
            currentServerType_ = value;
            string ret="";
            switch (currentServerType_)
            {
                case Ralvavan.SQL.sqlTypes.sql2000:
                    ret = Ralvavan.SQL.sqlTypesList.sql2000;
                    break;
                case Ralvavan.SQL.sqlTypes.sql2005:
                    ret = Ralvavan.SQL.sqlTypesList.sql2005;
                    break;
                case Ralvavan.SQL.sqlTypes.vistaDB:
                    ret = Ralvavan.SQL.sqlTypesList.vistadb;
                    break;
                default:
                    ret = Ralvavan.SQL.sqlTypesList.none;
                    break;
            }
            Registry2.SetValue(@"Software\Ralvavan\PCSecretary", "CurrentServerType", ret);
        }
    }

        /// <summary>
        /// Returns the server location for the current server type.
        /// if current server type is none then it returns current 
        /// server location in Software\Ralvavan\PCSecretary folder
        /// </summary>
    public static string serverLocation
    {
        get
        {
            // Chooses the subkey from the cached field rather than rereading the registry, so the
            // result follows whichever engine currentServerType last read or set.
            switch (currentServerType_)
            {
                case Ralvavan.SQL.sqlTypes.sql2000:
                    return Registry2.GetValue(@"Software\Ralvavan\PCSecretary\sql2000", "ServerLocation");
                case Ralvavan.SQL.sqlTypes.sql2005:
                    return Registry2.GetValue(@"Software\Ralvavan\PCSecretary\sql2005", "ServerLocation");
                case Ralvavan.SQL.sqlTypes.vistaDB:
                    return Registry2.GetValue(@"Software\Ralvavan\PCSecretary\vistadb", "ServerLocation");
                default:
                    return Registry2.GetValue(@"Software\Ralvavan\PCSecretary", "ServerLocation");
            }
        }
        set
        {
            //We should save two versions of server location
            //registry value for each database type

            switch (currentServerType_)
            {
                case Ralvavan.SQL.sqlTypes.sql2000:
                    Registry2.SetValue(@"Software\Ralvavan\PCSecretary\sql2000", "ServerLocation", value);
                    break;
                case Ralvavan.SQL.sqlTypes.sql2005:
                    Registry2.SetValue(@"Software\Ralvavan\PCSecretary\sql2005", "ServerLocation", value);
                    break;
                case Ralvavan.SQL.sqlTypes.vistaDB:
                    Registry2.SetValue(@"Software\Ralvavan\PCSecretary\vistadb", "ServerLocation", value);
                    break;
                default:
                    // For none, this write and the global write below both set the same
                    // PCSecretary value.
                    Registry2.SetValue(@"Software\Ralvavan\PCSecretary", "ServerLocation", value);
                    break;
            }

            //we did not need to save registry vale in the global key but is
            //some applications do not check for current server type.
            //we are going to use it the old way.

            Registry2.SetValue(@"Software\Ralvavan\PCSecretary", "ServerLocation", value);
        }
    }

        /// <summary>
        /// Returns note fodler location path from registry.
        /// </summary>
        public static string noteLocation
    {
        get
        {
            return Registry2.GetValue(@"Software\Ralvavan\PCSecretary", "NoteLocation");
        }
        set
        {
            Registry2.SetValue(@"Software\Ralvavan\PCSecretary", "NoteLocation", value);
        }
    }

        /// <summary>
        /// Returns client folder location path from registry
        /// </summary>
        public static string clientLocation
    {
        get
        {
            return Registry2.GetValue(@"Software\Ralvavan\PCSecretary", "ClientLocation");
        }
        set
        {
            Registry2.SetValue(@"Software\Ralvavan\PCSecretary", "ClientLocation", value);
        }
    }

        /// <summary>
        /// Retrieves the connection string of the current selected database server in the registry.
        /// </summary>
    public static string ConnectionString
    {
        get
        {
            // As in serverLocation, the subkey comes from the cached engine, but here none and any
            // unrecognised engine read from the vistadb subkey instead of the global key.
            switch (currentServerType_)
            {
                case Ralvavan.SQL.sqlTypes.sql2000:
                    return Registry2.GetValue(@"Software\Ralvavan\PCSecretary\sql2000", "ConnectionString");
                case Ralvavan.SQL.sqlTypes.sql2005:
                    return Registry2.GetValue(@"Software\Ralvavan\PCSecretary\sql2005", "ConnectionString");
                case Ralvavan.SQL.sqlTypes.vistaDB:
                    return Registry2.GetValue(@"Software\Ralvavan\PCSecretary\vistadb", "ConnectionString");
                default:
                    return Registry2.GetValue(@"Software\Ralvavan\PCSecretary\vistadb", "ConnectionString");
            }
        }
        set
        {
            // Writes only the per-engine subkey, with none going to vistadb, so no global
            // ConnectionString value is kept.
            switch (currentServerType_)
            {
                case Ralvavan.SQL.sqlTypes.sql2000:
                    Registry2.SetValue(@"Software\Ralvavan\PCSecretary\sql2000", "ConnectionString", value);
                    break;
                case Ralvavan.SQL.sqlTypes.sql2005:
                    Registry2.SetValue(@"Software\Ralvavan\PCSecretary\sql2005", "ConnectionString", value);
                    break;
                case Ralvavan.SQL.sqlTypes.vistaDB:
                    Registry2.SetValue(@"Software\Ralvavan\PCSecretary\vistadb", "ConnectionString", value);
                    break;
                default:
                    Registry2.SetValue(@"Software\Ralvavan\PCSecretary\vistadb", "ConnectionString", value);
                    break;
            }
        }
    }
        
    }


    /// <summary>
    /// Single-key variant. All three locations live directly under Software\Ralvavan\PCSecretary,
    /// with no per-engine subkey.
    /// </summary>
    public class Registry
    {
                /// <summary>
                /// Same shared-key pattern as Registry2.key: GetValue stores the opened key here
                /// and closes it in its finally block.
                /// </summary>
                public static Microsoft.Win32.RegistryKey key;

        /// <summary>
        /// Same lookup as Registry2.GetValue: an empty string for a missing subkey, a missing
        /// value, a non-string value or any other failure.
        /// </summary>
        public static string GetValue(string keyPath, string valueName)
        {
            string ret="";
            try
            {
                key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath);

                if (key != null)
                {
                    if(key.GetValue(valueName)!=null)
                    ret = (string)key.GetValue(valueName);
                }
            }
            catch (System.Exception e)
            {
                string s = e.Message;
            }
            finally
            {
                if(key!=null) key.Close();
            }
            return ret;
            
        }


        /// <summary>
        /// Opens or creates the subkey and writes the string; any exception is swallowed, so the
        /// caller gets no sign of failure.
        /// </summary>
        public static void SetValue(string sKeyName, string sName, string sValue)
        {
            RegistryKey oKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sKeyName, true);
            try
            {
                if (oKey == null)
                {
                    oKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(sKeyName);
                }

                oKey.SetValue(sName, sValue);
                oKey.Close();
            }
            catch (System.Exception e)
            {
                string s = e.Message;
            }
            finally
            {
                oKey.Close();
            }
        }

        /// <summary>
        /// Uses the same global ServerLocation value that Registry2.serverLocation always writes,
        /// so a location set through Registry2 for any engine is visible here.
        /// </summary>
        public static string serverLocation
        {
            get
            {
                return GetValue(@"Software\Ralvavan\PCSecretary", "ServerLocation");
            }
            set
            {
                SetValue(@"Software\Ralvavan\PCSecretary", "ServerLocation",value);	
            }
        }
        /// <summary>
        /// Shares the NoteLocation value with Registry2.noteLocation, which uses the same key and
        /// name.
        /// </summary>
        public static string noteLocation
        {
            get
            {
                return GetValue(@"Software\Ralvavan\PCSecretary", "NoteLocation");
            }
            set
            {
                SetValue(@"Software\Ralvavan\PCSecretary", "NoteLocation",value);
            }
        }

        /// <summary>
        /// Shares ClientLocation with Registry2.clientLocation; XML.GetValue reads this value to
        /// find its configuration file.
        /// </summary>
        public static string clientLocation
        {
            get
            {
                return GetValue(@"Software\Ralvavan\PCSecretary", "ClientLocation");
            }
            set
            {
                SetValue(@"Software\Ralvavan\PCSecretary", "ClientLocation",value);	
            }
        }


    }



}
