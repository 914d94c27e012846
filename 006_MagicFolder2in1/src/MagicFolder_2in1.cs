/*
 * Wraps two interchangeable folder-and-URI database back ends behind one class, one for the SQL
 * Server engine values and one for VistaDB, and forwards each call to whichever back end the
 * constructor created. The constructor first resolves a connection string in two steps. It cleans
 * up the account name and looks up that account's UserID by email over the engine's default
 * connection. It then prefixes the ID to form a database name and builds the final connection
 * string from it. Afterwards each instance method tries the server back end first, then the
 * VistaDB one, and gives a neutral result when neither exists.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Data;
using Ralvavan.SQL;
using MagicFolderCreator;
using MagicFolderCreator_VistaDB;
using System.Data.SqlClient;
using VistaDB;
using VistaDB.Provider;

namespace MagicFolder_2in1
{
    /// <summary>
    /// Local record shape that both back ends' records are copied into. Path and Type go through
    /// setters that lowercase the value, so a stored "C:\Docs" reads back as "c:\docs", and
    /// assigning null to either throws NullReferenceException from ToLower. Time and Description
    /// are stored as given.
    /// </summary>
    public struct MagicFileType
    {
        private string Path_;
        private string Type_;
        public string Time;
        public string Description;

        public string Path
        {
            get
            {
                return Path_;
            }
            set
            {
                Path_ = value.ToLower();
            }
        }

        public string Type
        {
            get
            {
                return Type_;
            }
            set
            {
                Type_ = value.ToLower();
            }
        }
    }

	public class MagicFolder_2in1
	{
        /// <summary>
        /// Engine chosen at construction; it decides which database-name lookup runs and which of
        /// the two back-end fields gets created.
        /// </summary>
        private sqlTypes sqltype;
        private string accountName;
        /// <summary>
        /// At most one of these two is set, and only by the constructor. Every forwarding method
        /// tests mgFolder first.
        /// </summary>
        private MagicFolder mgFolder;
        private MagicFolder_VistaDB mgFolder_VistaDB;

		/// <summary>
		/// For sqlTypes.none both back ends stay null, so afterwards the void methods do nothing,
		/// the Boolean methods return false and the searches return null.
		/// </summary>
		public MagicFolder_2in1(sqlTypes sqltype_, string accountName_)
		{
			sqltype = sqltype_;
			// Must run before getConnectionString, which reads accountName as the email to look
			// up.
			accountName = cleanUpAccountName(accountName_);

            string strConnection = getConnectionString();
            // An empty string here means the engine is none or no database name was found. The
            // message is shown but construction goes on, and a back end for the engine is still
            // created with the empty string.
            if (strConnection == "")
            {
                System.Windows.Forms.MessageBox.Show("Cannot retrieve connection string for database engine: " + Names.sqlTypesToString(sqltype) + ", account: " + accountName);
            }

            // Only these three engine values create a back end; any other value leaves both fields
            // null.
            if (sqltype == sqlTypes.sql2005 || sqltype == sqlTypes.sql2000)
            {
                mgFolder = new MagicFolder(strConnection);
            }
            else if (sqltype == sqlTypes.vistaDB)
            {
                mgFolder_VistaDB = new MagicFolder_VistaDB(strConnection);
            }
		}
        
        public static MagicFileType convertMagicFileType(object record_)
        {
            MagicFileType fType = new MagicFileType();
            
            // The back end is picked from the runtime type's full name, case-insensitively: any
            // name containing "vistadb" is treated as the VistaDB record. Anything else is cast to
            // the server record, so an unrelated type throws InvalidCastException and a null record_
            // throws NullReferenceException.
            if (record_.GetType().FullName.ToLower().IndexOf("vistadb") > -1)
            {
                fType.Description = ((MagicFolderCreator_VistaDB.MagicFileType)record_).Description;
                // Path and Type are copied through the lowercasing setters, so the result can
                // differ in case from the source record, and a null Path or Type in the source
                // throws here.
                fType.Path = ((MagicFolderCreator_VistaDB.MagicFileType)record_).Path;
                fType.Time = ((MagicFolderCreator_VistaDB.MagicFileType)record_).Time;
                fType.Type = ((MagicFolderCreator_VistaDB.MagicFileType)record_).Type;
            }
            else
            {
                fType.Description = ((MagicFolderCreator.MagicFileType)record_).Description;
                fType.Path = ((MagicFolderCreator.MagicFileType)record_).Path;
                fType.Time = ((MagicFolderCreator.MagicFileType)record_).Time;
                fType.Type = ((MagicFolderCreator.MagicFileType)record_).Type;
            }

            return fType;
        }

		/// <summary>
		/// Drops a trailing parenthesised remark. For "abc (2)" the bracket is at 4, so
		/// Substring(0, 4) gives "abc " and Trim gives "abc". A bracket at position 0, as in
		/// "(abc)", is not greater than 0, so that name comes back unchanged. A name without a
		/// bracket is returned untrimmed, and null and empty both become "".
		/// </summary>
		private string cleanUpAccountName(string accountName_) 
		{
			if (accountName_==null || accountName_=="")
			{
				return "";
			}
			int BracketPos = accountName_.IndexOf("(");

            if (BracketPos > 0)
            {
                return accountName_.Substring(0, BracketPos).Trim();
            }
            else
            {
                return accountName_;
            }
		}
        
        /// <summary>
        /// Every forwarding method keeps the same order: the server back end if present, else
        /// VistaDB, else the call does nothing.
        /// </summary>
        public void addTopic(String strTopic)
        {
            if (mgFolder != null)
            {
                mgFolder.addTopic(strTopic);
            }
            else if (mgFolder_VistaDB != null)
            {
                mgFolder_VistaDB.addTopic(strTopic);
            }
        }

        public void AddUri(String path)
        {
            if (mgFolder != null)
            {
                mgFolder.AddUri(path);
            }
            else if (mgFolder_VistaDB != null)
            {
                mgFolder_VistaDB.AddUri(path);
            }
        }

        public void AddUri(String path, String title)
        {
            if (mgFolder != null)
            {
                mgFolder.AddUri(path, title);
            }
            else if (mgFolder_VistaDB != null)
            {
                mgFolder_VistaDB.AddUri(path, title);
            }
        }

        public void AddUri(String path, String title, String oldpath)
        {
            if (mgFolder != null)
            {
                mgFolder.AddUri(path, title, oldpath);
            }
            else if (mgFolder_VistaDB != null)
            {
                mgFolder_VistaDB.AddUri(path, title, oldpath);
            }
        }

        /// <summary>
        /// Returns true whenever a back end was called and false only when neither exists. Nothing
        /// the back end's own method might return is used here.
        /// </summary>
        public Boolean RenameUriToDatabase(bool exactMatch, BackgroundWorker worker, DoWorkEventArgs e)
        {
            if (mgFolder != null)
            {
                mgFolder.RenameUriToDatabase(exactMatch, worker, e);
            }
            else if (mgFolder_VistaDB != null)
            {
                mgFolder_VistaDB.RenameUriToDatabase(exactMatch, worker, e);
            }
            else
            {
                return false;
            }

            return true;
        }

        public void Save()
        {
            if (mgFolder != null)
            {
                mgFolder.Save();
            }
            else if (mgFolder_VistaDB != null)
            {
                mgFolder_VistaDB.Save();
            }
        }

        /// <summary>
        /// Same rule as RenameUriToDatabase: true means a back end was called, not that the save
        /// succeeded.
        /// </summary>
        public Boolean SaveUriToDatabase()
        {
            if (mgFolder != null)
            {
                mgFolder.SaveUriToDatabase();
            }
            else if (mgFolder_VistaDB != null)
            {
                mgFolder_VistaDB.SaveUriToDatabase();
            }
            else
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// The search methods hand back the back end's list unchanged, and null when no back end
        /// exists, so callers must check for null before iterating.
        /// </summary>
        public ArrayList SearchFilesInDatabase(String s, BackgroundWorker worker, DoWorkEventArgs e)
        {
            if (mgFolder != null)
            {
                return mgFolder.SearchFilesInDatabase(s, worker, e);
            }
            else if (mgFolder_VistaDB != null)
            {
                return mgFolder_VistaDB.SearchFilesInDatabase(s, worker, e);
            }
            else
            {
                return null;
            }
        }

        public ArrayList SearchFoldersAndSubFoldersInDatabase(String s)
        {
            if (mgFolder != null)
            {
                return mgFolder.SearchFoldersAndSubFoldersInDatabase(s);
            }
            else if (mgFolder_VistaDB != null)
            {
                return mgFolder_VistaDB.SearchFoldersAndSubFoldersInDatabase(s);
            }
            else
            {
                return null;
            }
        }

        public ArrayList SearchFilesWithinAFolder(String s)
        {
            if (mgFolder != null)
            {
                return mgFolder.SearchFilesWithinAFolder(s);
            }
            else if (mgFolder_VistaDB != null)
            {
                return mgFolder_VistaDB.SearchFilesWithinAFolder(s);
            }
            else
            {
                return null;
            }
        }

        public ArrayList SearchFoldersInDatabase(String s, BackgroundWorker worker, DoWorkEventArgs e)
        {
            if (mgFolder != null)
            {
                return mgFolder.SearchFoldersInDatabase(s, worker, e);
            }
            else if (mgFolder_VistaDB != null)
            {
                return mgFolder_VistaDB.SearchFoldersInDatabase(s, worker, e);
            }
            else
            {
                return null;
            }
        }

        public ArrayList SearchWebInDatabase(String s, BackgroundWorker worker, DoWorkEventArgs e)
        {
            if (mgFolder != null)
            {
                return mgFolder.SearchWebInDatabase(s, worker, e);
            }
            else if (mgFolder_VistaDB != null)
            {
                return mgFolder_VistaDB.SearchWebInDatabase(s, worker, e);
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Unlike the two Boolean methods above, this one passes the back end's own result through.
        /// </summary>
        public Boolean WipeUriFromDatabase()
        {
            if (mgFolder != null)
            {
                return mgFolder.WipeUriFromDatabase();
            }
            else if (mgFolder_VistaDB != null)
            {
                return mgFolder_VistaDB.WipeUriFromDatabase();
            }
            else
            {
                return false;
            }
        }

		/// <summary>
		/// Returns "" when the engine is none or no database name is found for the account.
		/// Otherwise the name comes from the account's UserID.
		/// </summary>
		public string getConnectionString()
		{
			if (sqltype==sqlTypes.none)
			{
				return "";
			}

			// The lookup below uses the engine's default connection string. Only the name it
			// yields is then combined with the engine to build the account's own connection
			// string.
			string strDatabaseName = "";

            if (sqltype == sqlTypes.sql2005 || sqltype == sqlTypes.sql2000)
            {
                strDatabaseName = getDatabaseName_SQL(sqltype, accountName);
            }
            else if (sqltype == sqlTypes.vistaDB)
            {
                strDatabaseName = getDatabaseName_VistaDB(sqltype, accountName);
            }

			if (strDatabaseName != "" && sqltype != sqlTypes.none)
            {
				return ConnectionString.getString(sqltype, strDatabaseName);
			}
			else
            {
				return "";
			}
		}      

		/// <summary>
		/// Maps an engine name to sqlTypes and asks the matching back end for its account list.
		/// Null or empty input, an unknown engine and any exception all give null; an unknown
		/// engine also shows a message box first.
		/// </summary>
		public static ArrayList getAccountList(String engineType)
		{
            if (engineType == null || engineType == "")
            {
                return null;
            }
            
			try
			{
                sqlTypes sqltype = Names.stringToSqlTypes(engineType);
                
                if (sqltype == sqlTypes.none)
                {
                    System.Windows.Forms.MessageBox.Show("Database engine type '" + engineType + "' does not exist.");
                    return null;
                }

                if (sqltype == sqlTypes.sql2005 || sqltype == sqlTypes.sql2000)
                {
                    // The server back end is told the engine because two engine values share it;
                    // the VistaDB call takes no engine.
                    return MagicFolder.getAccountList(sqltype);
                }
                else if (sqltype == sqlTypes.vistaDB)
                {
                    return MagicFolder_VistaDB.getAccountList();
                }
                else 
                {
                    return null;
                }
            }
			catch
			{
                return null;
			}
		}

		/// <summary>
		/// Looks up the UserID whose Email equals the account name and returns the engine's
		/// database prefix followed by that ID. With a prefix "P" and a UserID of 42, for example,
		/// the result is "P42". It returns "" when the engine has no default connection string, no
		/// row matches, the query throws, or the prefix is empty.
		/// </summary>
		public static string getDatabaseName_SQL(sqlTypes sqltype_, string accountName_)
		{
            bool ValidAccount = false;
            string strConnection = ConnectionString.getString(sqltype_);
            if (strConnection == "")
            {
                return "";
            }

            using (SqlConnection conn = new SqlConnection(strConnection))
            {
                if (conn == null)
                {
                    return null;
                }
                string strExec = "SELECT UserID FROM UserTable WHERE Email=@pEmail";
                Object objRet = null;

                // A Closed connection is opened on the first pass and the thread sleeps 500 ms.
                // The next pass breaks once the state is Open or Connecting, so an Open that
                // succeeds at once costs one 500 ms pause. Exceptions from Open are outside the
                // try below and reach the caller.
                for (int i = 0; i < 4; i++)
                {
                    if (conn.State == ConnectionState.Closed)
                    {
                        conn.Open();
                    }
                    else if (conn.State == ConnectionState.Open || conn.State == ConnectionState.Connecting)
                    {
                        break;
                    }
                    System.Threading.Thread.Sleep(500);
                }

                
                SqlCommand cmd = new SqlCommand(strExec, conn);
                // The account name is passed as a parameter declared as NVarChar of size 255, not
                // joined into the SQL text.
                SqlParameter param = cmd.Parameters.Add("@pEmail", SqlDbType.NVarChar, 255);
                param.Direction = ParameterDirection.Input;
                param.Value = accountName_;

                try
                {
                    // ExecuteScalar returns the first column of the first row, or null when no row
                    // matches. That null is what marks the account as unknown.
                    objRet = cmd.ExecuteScalar();

                    if (objRet == null)
                    {
                        ValidAccount = false;
                    }
                    else
                    {
                        ValidAccount = true;
                    }
                }
                catch (Exception ex)
                {
                    // A failed query only shows a message. ValidAccount stays false, so the method
                    // falls through to return "".
                    System.Windows.Forms.MessageBox.Show(ex.Message + "Failed to connect to database. Error# ELVETIA 0711010221.");
                }

                string strDatabasePrefix = Names.getDatabasePrefix(sqltype_);

                // Both conditions must hold before objRet is read. When either fails, the using
                // block ends, the connection is disposed and "" is returned.
                if (ValidAccount && strDatabasePrefix != "")
                {
                    return strDatabasePrefix + objRet.ToString();
                }
            }

            return "";
		}

        /// <summary>
        /// Same lookup and same return rules as getDatabaseName_SQL, run through the VistaDB
        /// provider's connection, command and parameter types instead of the SqlClient ones.
        /// </summary>
        public static string getDatabaseName_VistaDB(sqlTypes sqltype_, string accountName_)
        {
            bool ValidAccount = false;
            string strConnection = ConnectionString.getString(sqltype_);
            if (strConnection == "")
            {
                return "";
            }
         
            using (VistaDBConnection conn = new VistaDBConnection(strConnection))
            {
                if (conn == null)
                {
                    return null;
                }
                string strExec = "SELECT UserID FROM UserTable WHERE Email=@pEmail";
                Object objRet = null;

                // Same open-and-wait loop as the server lookup: up to four passes, with a 500 ms
                // sleep after each pass that does not break.
                for (int i = 0; i < 4; i++)
                {
                    if (conn.State == ConnectionState.Closed)
                    {
                        conn.Open();
                    }
                    else if (conn.State == ConnectionState.Open || conn.State == ConnectionState.Connecting)
                    {
                        break;
                    }
                    System.Threading.Thread.Sleep(500);
                }

                VistaDBCommand cmd = new VistaDBCommand(strExec, conn);
                VistaDBParameter param = cmd.Parameters.Add("@pEmail", VistaDBType.NVarChar, 255);
                param.Direction = ParameterDirection.Input;
                param.Value = accountName_;

                try
                {
                    objRet = cmd.ExecuteScalar();

                    if (objRet == null)
                    {
                        ValidAccount = false;
                    }
                    else
                    {
                        ValidAccount = true;
                    }
                }
                catch (Exception ex)
                {
                    // As with the server lookup, a failed query leaves ValidAccount false, so the
                    // result is "".
                    System.Windows.Forms.MessageBox.Show(ex.Message + "Failed to connect to database. Error# ELVETIA 0711010221.");
                }
                
                string strDatabasePrefix = Names.getDatabasePrefix(sqltype_);

                if (ValidAccount && strDatabasePrefix != "")
                {
                    return strDatabasePrefix + objRet.ToString();
                }
            }

            return "";
        }
	}
}
