/*
 * Keeps a folder record and its linked files, folders, web pages and topics in a VistaDB database.
 * FileTable, FolderTable and WebPage rows each get a GlobalID row, and the Network table holds
 * From/To GlobalID links. Topics and uris are first collected in memory through addTopic and
 * AddUri. Save then finds or creates the folder's own GlobalID in id_, which SaveUriToDatabase
 * uses as the source of each link it adds. WipeUriFromDatabase and RenameUriToDatabase walk the
 * same uri list to unlink or move entries, and the search methods return ArrayLists of LIKE
 * matches. Each database method opens its own connection, from the static connectionString except
 * in getAccountList.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms ;
using System.Collections;
using System.Text ;
using VistaDB;
using VistaDB.Provider;

namespace MagicFolderCreator_VistaDB
{
	/// <summary>
	/// Instance state is the topic set, the uri list and the folder GlobalID; the connection string
	/// is static, so all instances share it.
	/// </summary>
	public class MagicFolder_VistaDB
	{
		public const string DBType		= "4" ;
		public const string FileType	= "6" ;
		public const string WebType		= "7" ;
		public const string FolderType	= "20" ;
		/// <summary>
		/// Shared by every instance and read by each instance database method, which returns false,
		/// null or nothing at once when it is null or empty. The one-argument constructor
		/// overwrites it for all instances.
		/// </summary>
		public static string connectionString = "" ;

		/// <summary>
		/// Created on the first addTopic call; Save enumerates it without a null check, so at least
		/// one topic must be added before Save runs.
		/// </summary>
		private TopicDictionary topics_ ;


		private string id_ ;
		public string ID
		{
			get 
			{
				return id_ ; 
			}
		}

		/// <summary>
		/// List of MagicFolderUri entries, created on the first AddUri call; the save, wipe and
		/// rename methods return false while it is still null.
		/// </summary>
		private ArrayList uris_ ;

		/// <summary>
		/// Assigns the static field, so the new string also applies to every existing instance and
		/// to later parameterless constructions.
		/// </summary>
		public MagicFolder_VistaDB(string connectionString_)
		{
			connectionString = connectionString_ ;
		}
		public MagicFolder_VistaDB()
		{		}
		private void MagicFolder_VistaDB_processStatus(int total, int current)
		{ }
		/// <summary>
		/// Entries are keyed by the Value the new Topic exposes, and the dictionary is created
		/// lazily on the first call.
		/// </summary>
		public void addTopic(string strTopic)
		{
			if (topics_ == null) 
			{
				topics_ = new TopicDictionary() ;
			}
			Topic aTopic = new Topic(strTopic) ;

			topics_.Add(aTopic.Value, aTopic) ;
		}
		
		/// <summary>
		/// Resolves id_ for the current topic set. It saves each topic, looks for an existing
		/// folder GlobalID linked to exactly these topics and reuses it, or else inserts a new
		/// GlobalID and links it to every topic and to itself. Exceptions set id_ to null, are
		/// logged and rethrown; the finally block closes the connection and logs success or failure
		/// from id_.
		/// </summary>
		public void Save()
		{
			// Starting text only; the same command is given to each Topic.Save and then receives
			// the lookup text built below.
			string sql = "SELECT 1" ;
			object value = null ;
			// A null or empty connection string leaves id_ unchanged and returns without touching
			// the database.
			if (connectionString == "" || connectionString == null) { return ; }
			using (VistaDBConnection connection = new VistaDBConnection(connectionString))
			{

				if (connection == null) 
				{ return; }
				try 
				{

					// Opens the connection with up to ten passes 200 ms apart, stopping once the
					// state is Open or Connecting. Traced: pass 0 finds Closed, calls Open and
					// sleeps 200 ms; pass 1 finds Open and breaks. An exception from Open goes
					// straight to the catch below.
					for (int j = 0 ;j <10; j++)
					{
						if (connection.State == ConnectionState.Closed)
						{
							connection.Open();
						}
						else if ((connection.State == ConnectionState.Open)
							|| (connection.State == ConnectionState.Connecting))
						{
							break ;
						}

						System.Threading.Thread.Sleep(200);
					}

					VistaDBCommand cmd = new VistaDBCommand(sql, connection);
					// Each topic saves itself through the shared command before the lookup, so
					// topics_[key].ID is available when the links are written below.
					foreach (string key in topics_.Keys) 
					{
						Topic topic = topics_[key];
						topic.Save(cmd) ;
					}
					//check and see 
					//if this topic combination already in db
					StringBuilder sb = new StringBuilder() ;
					// Looks for a FromGlobalID that links to every topic in topics_ and to no
					// other target whose GlobalID.Type is Topic.DBType.
					sb.Append("        SELECT FromGlobalID FROM") ;
					sb.Append("            Network INNER JOIN ") ;
					sb.Append("            GlobalID ON Network.ToGlobalID=GlobalID.GlobalID") ;
					sb.Append("        WHERE FromGlobalID IN") ;
					sb.Append("             (") ;
					sb.Append("                SELECT FromGlobalID FROM") ;
					sb.Append("                (") ;
					sb.Append("                    SELECT FromGlobalID, COUNT(FromGlobalID) As Cnt") ;
					sb.Append("                    FROM	Network ") ;
					sb.Append("                        INNER JOIN ") ;
					sb.Append("                             GlobalID ON Network.ToGlobalID=GlobalID.GlobalID") ;
					sb.Append("                        WHERE	") ;
					// topics_.ToString() is spliced in straight after IN, so it has to render as a
					// parenthesized list of topic GlobalIDs. The inner query counts, per folder,
					// how many of these topics it links to. Only links into this list are counted
					// there; the outer count of all its topic links drops a folder with others.
					sb.Append(string.Format("                       ToGlobalID IN {0}", topics_.ToString())) ;
					sb.Append(string.Format("                       AND GlobalID.Type={0}", Topic.DBType)) ;
					sb.Append("                    GROUP BY ") ;
					sb.Append("                        FromGlobalID") ;
					sb.Append("                )") ;
					sb.Append("                WHERE") ;
					// Keeps folders whose links into the topic list number exactly topics_.Count,
					// so they link to all of the topics.
					sb.Append(string.Format("              cnt={0}",topics_.Count)) ;
					sb.Append("             )") ;
					// Traced for topics A and B, with @pCnt = 2: folder X linking A and B has
					// inner count 2 and outer count 2 and matches; folder Y linking A, B and C has
					// inner count 2 but outer count 3 and is dropped; folder Z linking only A
					// fails the inner count.
					sb.Append(string.Format("        AND GlobalID.Type={0} GROUP BY FromGlobalID HAVING COUNT(FromGlobalID)=@pCnt", Topic.DBType)) ;
					// The parameter stays on the command for the rest of Save and is cleared only
					// at the end of the insert path.
					cmd.Parameters.Add("@pCnt", VistaDBType.Int).Value = topics_.Count ;
					cmd.CommandText = sb.ToString() ;
					VistaDBDataReader myReader = cmd.ExecuteReader() ;

					// Only the first matching FromGlobalID is taken; value stays null when no row
					// comes back, which sends control to the insert path.
					while (myReader.Read())
					{
						value = myReader["FromGlobalID"].ToString() ;
						break ;
					}
					myReader.Close() ;

					if (value != null) 
					{
						id_ = value.ToString() ;
					}
					else 
					{
						// Inserts the folder's own GlobalID row with Type DBType and reads the new
						// identity in the same batch; a null scalar sets id_ to "0".
						cmd.CommandText = "INSERT INTO GlobalID(Type, LastAccess) VALUES(" + 
							MagicFolder_VistaDB.DBType + ", GETDATE()); " +
							"SELECT @@IDENTITY" ;
						object o = cmd.ExecuteScalar() ;
						if (o != null) { id_ = o.ToString() ;}
						else { id_ = "0" ;} ;


						// Links the new folder to each topic, first counting existing rows for
						// that From/To pair so an existing pair is not inserted again.
						foreach (string key in topics_.Keys) 
						{
							cmd.CommandText = "SELECT COUNT(*) FROM Network WHERE FromGlobalID=" + 
								id_ +
								" AND ToGlobalID=" + 
								topics_[key].ID ;
							int cnt = 0 ;
							o = cmd.ExecuteScalar() ;
							if (o != null) 
							{
								cnt = Convert.ToInt32(o.ToString()) ;
							}
							if (cnt == 0) 
							{
								cmd.CommandText = "INSERT INTO Network(FromGlobalID, ToGlobalID) VALUES (" +
									id_ + "," +
									topics_[key].ID + ")" ;
								cmd.ExecuteNonQuery() ;
							}
						}

						//insert self reference
						cmd.CommandText = "INSERT INTO Network(FromGlobalID, ToGlobalID) VALUES (" +
							id_ + "," +
							id_ + ")" ;
						cmd.ExecuteNonQuery() ;
						// Removes @pCnt once the insert path has finished with the command.
						cmd.Parameters.Clear() ;
					}
				}
				catch (Exception e)
				{
					// A null id_ marks the failure both for callers and for the log message in the
					// finally block.
					id_ = null ;
					if (DBConnection.dbLog != null) { DBConnection.dbLog.Write("MagicFolder.Save()\t:" + e.Message) ; }
					throw e ;
				}
				finally
				{
					// Runs on success and failure alike: closes the connection if it is still
					// open, then logs using id_, which is non-null here only when the try block
					// completed.
					if (connection != null && connection.State != ConnectionState.Closed) 
					{
						connection.Close() ;
					}
					if (id_ != null) 
					{
						if (DBConnection.dbLog != null) { DBConnection.dbLog.Write("Magic Folder " + id_ + " Created Successfully.") ; }
					}
					else
					{
						if (DBConnection.dbLog != null) { DBConnection.dbLog.Write("Magic Folder Created Failed.") ; } 
					}
				}
			}
		}
		/// <summary>
		/// Inserts the uris in the current magic folder in to
		/// the specified database
		/// </summary>
		/// <returns>True if uris are successfully added, false otherwise</returns>
		public bool SaveUriToDatabase()
		{
			// Stays false until a uri is fully processed, so a list in which every Path is null
			// makes the method return false.
			bool ok = false ;
			if (uris_ == null) { return false ; }

			// Each of the three local-table scripts inserts a row for @pPath only when none exists
			// and then returns its LocalID, so saving the same path twice reuses the first row.
			StringBuilder sbFile = new StringBuilder() ;
			sbFile.Append("	DECLARE @cnt as INTEGER;") ;
			sbFile.Append("	SELECT @cnt = COUNT(*) FROM FileTable WHERE Path=@pPath;") ;
			sbFile.Append("   IF (@cnt = 0)") ;
			sbFile.Append("       INSERT INTO FileTable(Path, Description, LastAccess) ") ;
			sbFile.Append("       VALUES(@pPath, @pdescription, GETDATE());") ;
			sbFile.Append("   Select Top 1 LocalID FROM FileTable WHERE Path=@pPath;") ;

			StringBuilder sbFolder = new StringBuilder() ;
			sbFolder.Append("	DECLARE @cnt as INTEGER;") ;
			sbFolder.Append("	SELECT @cnt = COUNT(*) FROM FolderTable WHERE Path=@pPath;") ;
			sbFolder.Append("  IF (@cnt = 0)") ;
			sbFolder.Append("      INSERT INTO FolderTable(Path, Description, LastAccess) ") ;
			sbFolder.Append("      VALUES(@pPath, @pdescription, GETDATE());") ;
			sbFolder.Append("  Select Top 1 LocalID FROM FolderTable WHERE Path=@pPath;");

			
			StringBuilder sbWeb = new StringBuilder() ;
			sbWeb.Append("	DECLARE @cnt as INTEGER;") ;
			sbWeb.Append("	SELECT @cnt = COUNT(*) FROM WebPage WHERE URL=@pPath;") ;
			sbWeb.Append("   IF (@cnt = 0)") ;
			sbWeb.Append("       INSERT INTO WebPage(URL, TITLE, LastAccess) ") ;
			sbWeb.Append("       VALUES(@pPath, @pdescription, GETDATE());") ;
			sbWeb.Append("   Select Top 1 LocalID FROM WebPage WHERE URL=@pPath;") ;

			
			// Same get-or-insert pattern for the GlobalID row, keyed by LocalID and Type,
			// returning the GlobalID.
			StringBuilder sbGlobal = new StringBuilder() ;
			sbGlobal.Append("	DECLARE @cnt as INTEGER;") ;
			sbGlobal.Append("	SELECT @cnt = COUNT(*) FROM GlobalID WHERE LocalID=@pLocalID AND Type=@pType;") ;
			sbGlobal.Append("    IF (@cnt = 0)") ;
			sbGlobal.Append("       INSERT INTO GlobalID(LocalID, Type, LastAccess)") ;
			sbGlobal.Append("       VALUES (@pLocalID, @pType, GETDATE());") ;
			sbGlobal.Append("    Select Top 1 GlobalID FROM GlobalID WHERE LocalID=@pLocalID AND Type=@pType;") ;			
			
			// Adds the folder-to-entry link only when that From/To pair is absent.
			StringBuilder sbNetwork = new StringBuilder() ;
			sbNetwork.Append("	DECLARE @cnt as INTEGER;") ;
			sbNetwork.Append("	SELECT @cnt = COUNT(*) FROM Network WHERE FromGlobalID=@pFromGlobalID AND  ToGlobalID=@pToglobalID;") ;
			sbNetwork.Append("    IF (@cnt = 0)") ;
			sbNetwork.Append("       INSERT INTO Network(FromGlobalID, ToGlobalID)") ;
			sbNetwork.Append("       VALUES (@pFromGlobalID, @pToglobalID);") ;

			// Refreshes the folder's LastAccess when its GlobalID row exists; no row is inserted
			// otherwise.
			StringBuilder sbLastAccess = new StringBuilder() ;
			sbLastAccess.Append("	IF EXISTS(SELECT 1 FROM GlobalID WHERE GlobalID=@pFromGlobalID)") ;
			sbLastAccess.Append("        UPDATE GlobalID") ;
			sbLastAccess.Append("            SET LastAccess=GETDATE()") ;
			sbLastAccess.Append("        WHERE GlobalID=@pFromGlobalID") ;



			int iLocalID = 0 ;
			int iGlobalID = 0 ;

			// Returns false before any connection is made when the connection string is missing.
			if (connectionString == "" || connectionString == null) { return false ; }
			using (VistaDBConnection connection = new VistaDBConnection(connectionString))
			{

				if (connection == null) { return false; }
				try 
				{
					// Same ten-pass, 200 ms open loop as in Save.
					for (int j = 0; j <10; j++) 
					{
						if (connection.State == ConnectionState.Closed)
						{
							connection.Open();
						}	
						else if ((connection.State == ConnectionState.Open)
							|| (connection.State == ConnectionState.Connecting))
						{
							break ;
						}
						System.Threading.Thread.Sleep(200);
					}

					// One command carries all six parameters for every script in the loop; each
					// step reassigns the values its script reads before executing.
					VistaDBCommand  sqlCmd = connection.CreateCommand();
					sqlCmd.Connection = connection ;
					VistaDBParameter myParameter = sqlCmd.Parameters.Add("@pPath", VistaDBType.NVarChar, 1000) ;
					myParameter.Direction = ParameterDirection.Input ;
					myParameter = sqlCmd.Parameters.Add("@pDescription", VistaDBType.NVarChar, 1000) ;
					myParameter.Direction = ParameterDirection.Input ;
					myParameter = sqlCmd.Parameters.Add("@pType", VistaDBType.TinyInt) ;
					myParameter.Direction = ParameterDirection.Input ;
					myParameter = sqlCmd.Parameters.Add("@pLocalID", VistaDBType.BigInt) ;
					myParameter.Direction = ParameterDirection.Input ;
					myParameter = sqlCmd.Parameters.Add("@pFromGlobalID", VistaDBType.BigInt) ;
					myParameter.Direction = ParameterDirection.Input ;
					myParameter = sqlCmd.Parameters.Add("@pToGlobalID", VistaDBType.BigInt) ;
					myParameter.Direction = ParameterDirection.InputOutput ;
					// Per uri the chain is: local row by path, GlobalID row for that LocalID and
					// type, link from the folder, then the folder's LastAccess.
					foreach (MagicFolderUri aUri in uris_)
					{
						// Entries without a Path are skipped and leave ok unchanged.
						if (aUri.Path != null)
						{
							try 
							{
								// The uri's Type string picks the table: FileType goes to
								// FileTable, FolderType to FolderTable, and WebType to WebPage,
								// where the Title is stored in TITLE.
								switch (aUri.Type) 
								{
									case FileType :
										sqlCmd.CommandText = sbFile.ToString() ;
										break ;
									case FolderType :
										sqlCmd.CommandText = sbFolder.ToString() ;
										break ;
									case WebType :
										sqlCmd.CommandText = sbWeb.ToString() ;
										break ;
								}
								sqlCmd.Parameters["@pPath"].Value = aUri.Path ;
								sqlCmd.Parameters["@pDescription"].Value = aUri.Title ;
								sqlCmd.Parameters["@pType"].Value = Convert.ToInt32(aUri.Type) ;
								sqlCmd.Parameters["@pLocalID"].Value = 0 ;
								sqlCmd.Parameters["@pFromGlobalID"].Value = 0 ;
								sqlCmd.Parameters["@pToGlobalID"].Value = 0 ;

								// The script's final SELECT supplies the scalar, the LocalID for
								// this path; a null scalar becomes 0.
								object o = sqlCmd.ExecuteScalar() ;

								if (o != null) 
								{
									iLocalID = Convert.ToInt32(o.ToString()) ;
								}
								else
								{
									iLocalID = 0 ;
								}
							
								// Turns the LocalID into a GlobalID of the uri's type, creating
								// the row on first use.
								sqlCmd.CommandText = sbGlobal.ToString() ;
							
								sqlCmd.Parameters["@pLocalID"].Value = iLocalID ;
								sqlCmd.Parameters["@pType"].Value = Convert.ToInt32(aUri.Type) ;
								sqlCmd.Parameters["@pPath"].Value = aUri.Path ;
								sqlCmd.Parameters["@pDescription"].Value = aUri.Title ;
								sqlCmd.Parameters["@pFromGlobalID"].Value = 0 ;
								sqlCmd.Parameters["@pToGlobalID"].Value = 0 ;


								o = sqlCmd.ExecuteScalar() ;
								if (o != null) 
								{
									iGlobalID = Convert.ToInt32(o.ToString()) ;
								}
								else
								{ 
									iGlobalID = 0 ;
								}

							
								sqlCmd.CommandText = sbNetwork.ToString() ;
							
								// The link runs from the folder's GlobalID in id_ to this entry's
								// GlobalID, so Save must have set id_ before this method runs for
								// the links to start at the folder.
								sqlCmd.Parameters["@pFromGlobalID"].Value = Convert.ToInt32(id_) ;
								sqlCmd.Parameters["@pToGlobalID"].Value = iGlobalID ;
								sqlCmd.Parameters["@pPath"].Value = "" ;
								sqlCmd.Parameters["@pDescription"].Value = "" ;
								sqlCmd.Parameters["@pType"].Value = 0 ;
								sqlCmd.Parameters["@pLocalID"].Value = 0 ;

								sqlCmd.ExecuteNonQuery() ;

								// Only @pFromGlobalID is read by this script; the other parameters
								// keep their values from the link step.
								sqlCmd.CommandText = sbLastAccess.ToString() ;								
								sqlCmd.Parameters["@pFromGlobalID"].Value = Convert.ToInt32(id_) ;

								sqlCmd.ExecuteNonQuery() ;

								ok = true ;
							}
							catch (Exception e)
							{
								ok = false ;
								if (DBConnection.dbLog != null) 
								{
									DBConnection.dbLog.Write("MagicFolder.SaveUriToDatabase():\t" + e.Message) ;
									DBConnection.dbLog.Write("Failed To Save " + aUri.Path) ;
								}
								// Rethrows after logging, so the first failing uri stops the whole
								// batch and the outer catch shows a message box and rethrows
								// again.
								throw e ;
							}
						}
					}
				}
				catch(Exception e)
				{
					ok = false ;
					// The message is shown and the exception rethrown, so callers see an exception
					// rather than a false return for database errors.
					MessageBox.Show(e.Message + "Failed to load files to Magic Folder.");
					throw e ;
				}
				finally
				{
					if (connection != null && connection.State != ConnectionState.Closed) { connection.Close(); }
				}
			}
			// Returns true only when the last processed uri completed, since an exception never
			// reaches this point.
			if (ok) { return true ; }
			else { return false ; }
		}

		/// <summary>
		/// Removes the selected uris in the current magic folder from 
		/// the specified database
		/// </summary>
		/// <returns>True if uris are successfully removed, false otherwise</returns>
		public bool WipeUriFromDatabase()
		{
			// Removes each uri: finds its LocalID by path and its GlobalID by LocalID and type,
			// deletes every Network link pointing at that GlobalID, then the GlobalID row and the
			// local row. A failing uri is logged and skipped, so ok reflects only the last uri.
			bool ok = false ;
			if (uris_ == null) { return false ; }

			// These lookups select 0 instead of returning no row when the path is absent, so the
			// null checks below skip a uri only when ExecuteScalar itself gives null.
			StringBuilder sbGetFileLocalID = new StringBuilder() ;
			sbGetFileLocalID.Append("	DECLARE @cnt as INTEGER;") ;
			sbGetFileLocalID.Append("	SELECT @cnt = COUNT(*) FROM FileTable WHERE Path=@pPath;") ;
			sbGetFileLocalID.Append("   IF (@cnt > 0)") ;
			sbGetFileLocalID.Append("        Select Top 1 LocalID FROM FileTable WHERE Path=@pPath;") ;
			sbGetFileLocalID.Append("   ELSE") ;
			sbGetFileLocalID.Append("        Select 0 LocalID;") ;

			StringBuilder sbGetFolderLocalID = new StringBuilder() ;
			sbGetFolderLocalID.Append("	DECLARE @cnt as INTEGER;") ;
			sbGetFolderLocalID.Append("	SELECT @cnt = COUNT(*) FROM FolderTable WHERE Path=@pPath;") ;
			sbGetFolderLocalID.Append("   IF (@cnt > 0)") ;
			sbGetFolderLocalID.Append("        Select Top 1 LocalID FROM FolderTable WHERE Path=@pPath;") ;
			sbGetFolderLocalID.Append("   ELSE") ;
			sbGetFolderLocalID.Append("        Select 0 LocalID;");

			StringBuilder sbGetWebLocalID = new StringBuilder() ;
			sbGetWebLocalID.Append("	DECLARE @cnt as INTEGER;") ;
			sbGetWebLocalID.Append("	SELECT @cnt = COUNT(*) FROM WebPage	WHERE URL=@pPath;") ;
			sbGetWebLocalID.Append("   IF (@cnt > 0)") ;
			sbGetWebLocalID.Append("        Select Top 1 LocalID FROM WebPage	WHERE URL=@pPath;") ;
			sbGetWebLocalID.Append("   ELSE") ;
			sbGetWebLocalID.Append("        Select 0 LocalID;") ;

			
			StringBuilder sbGetGlobalID = new StringBuilder() ;
			sbGetGlobalID.Append("	DECLARE @cnt as INTEGER;") ;
			sbGetGlobalID.Append("	SELECT @cnt = COUNT(*) FROM GlobalID WHERE LocalID=@pLocalID AND Type=@pType;") ;
			sbGetGlobalID.Append("   IF (@cnt > 0)") ;
			sbGetGlobalID.Append("        Select Top 1 GlobalID FROM GlobalID WHERE LocalID=@pLocalID AND Type=@pType;") ;
			sbGetGlobalID.Append("   ELSE") ;
			sbGetGlobalID.Append("        Select 0 GlobalID;") ;

			// Deletes every link to the entry from any folder, not only from this one, so the
			// entry leaves all folders at once.
			StringBuilder sbNetwork = new StringBuilder() ;
			sbNetwork.Append("	DELETE FROM Network WHERE ToGlobalID=@pToGlobalID") ;

			// Deletes run links first, then the GlobalID row, then the local row, so no Network
			// row is left pointing at a GlobalID that is gone.
			StringBuilder sbGlobal = new StringBuilder() ;
			sbGlobal.Append("	DELETE FROM GlobalID WHERE LocalID=@pLocalID AND Type=@pType");

			StringBuilder sbFile = new StringBuilder() ;
			sbFile.Append("	DELETE FROM FileTable	WHERE Path=@pPath") ;

			StringBuilder sbFolder = new StringBuilder() ;
			sbFolder.Append("	DELETE FROM FolderTable	WHERE Path=@pPath") ;

			StringBuilder sbWeb = new StringBuilder() ;
			sbWeb.Append("	DELETE FROM WebPage	WHERE URL=@pPath") ;


			if (connectionString == "" || connectionString == null) { return false ; }
			int iLocalID, iGlobalID ;
			// Not wrapped in using; the outer finally disposes it after the inner finally has
			// closed it.
			VistaDBConnection connection = new VistaDBConnection(connectionString);
			try 
			{

				if (connection == null) { return false; }

				try 
				{
					for (int j = 0; j <10; j++) 
					{
						if (connection.State == ConnectionState.Closed)
						{
							connection.Open();
						}	
						else if ((connection.State == ConnectionState.Open)
							|| (connection.State == ConnectionState.Connecting))
						{
							break ;
						}
						System.Threading.Thread.Sleep(200);
					}

					VistaDBCommand  sqlCmd = connection.CreateCommand();
					sqlCmd.Connection = connection ;
					VistaDBParameter myParameter = sqlCmd.Parameters.Add("@pPath", VistaDBType.NVarChar, 1000) ;
					myParameter.Direction = ParameterDirection.Input ;
					myParameter = sqlCmd.Parameters.Add("@pDescription", VistaDBType.NVarChar, 1000) ;
					myParameter.Direction = ParameterDirection.Input ;
					myParameter = sqlCmd.Parameters.Add("@pType", VistaDBType.TinyInt) ;
					myParameter.Direction = ParameterDirection.Input ;
					myParameter = sqlCmd.Parameters.Add("@pLocalID", VistaDBType.BigInt) ;
					myParameter.Direction = ParameterDirection.Input ;
					myParameter = sqlCmd.Parameters.Add("@pFromGlobalID", VistaDBType.BigInt) ;
					myParameter.Direction = ParameterDirection.Input ;
					myParameter = sqlCmd.Parameters.Add("@pToGlobalID", VistaDBType.BigInt) ;
					myParameter.Direction = ParameterDirection.InputOutput ;
					foreach (MagicFolderUri aUri in uris_)
					{
						// Each uri has its own try, so one failure is logged and the loop moves on
						// to the next uri.
						try
						{


							switch (aUri.Type) 
							{
								case FileType :
									sqlCmd.CommandText = sbGetFileLocalID.ToString() ;
									break ;
								case FolderType :
									sqlCmd.CommandText = sbGetFolderLocalID.ToString() ;
									break ;
								case WebType :
									sqlCmd.CommandText = sbGetWebLocalID.ToString() ;
									break ;
							}
							sqlCmd.Parameters["@pPath"].Value = aUri.Path ;
							sqlCmd.Parameters["@pDescription"].Value = aUri.Title ;
							sqlCmd.Parameters["@pType"].Value = Convert.ToInt32(aUri.Type) ;
							sqlCmd.Parameters["@pLocalID"].Value = 0 ;
							sqlCmd.Parameters["@pFromGlobalID"].Value = 0 ;
							sqlCmd.Parameters["@pToGlobalID"].Value = 0 ;

							string sLocalID = null ;
							object o = sqlCmd.ExecuteScalar() ;

							if (o != null) 
							{
								sLocalID = o.ToString() ;
							}
							if (sLocalID == null) { continue ;}
						
							iLocalID = Convert.ToInt32(sLocalID) ;
							sqlCmd.CommandText = sbGetGlobalID.ToString() ;
							
							sqlCmd.Parameters["@pLocalID"].Value = iLocalID ;
							sqlCmd.Parameters["@pType"].Value = Convert.ToInt32(aUri.Type) ;
							sqlCmd.Parameters["@pPath"].Value = aUri.Path ;
							sqlCmd.Parameters["@pDescription"].Value = aUri.Title ;
							sqlCmd.Parameters["@pFromGlobalID"].Value = 0 ;
							sqlCmd.Parameters["@pToGlobalID"].Value = 0 ;


							sLocalID = null ;
							o = sqlCmd.ExecuteScalar() ;
							if (o != null) 
							{
								sLocalID = o.ToString() ;
							}
							if (sLocalID == null) { continue ;}

							iGlobalID = Convert.ToInt32(sLocalID) ;
						
							sqlCmd.CommandText = sbNetwork.ToString() ;
							
							sqlCmd.Parameters["@pFromGlobalID"].Value = 0 ;
							sqlCmd.Parameters["@pToGlobalID"].Value = iGlobalID ;
							sqlCmd.Parameters["@pPath"].Value = "" ;
							sqlCmd.Parameters["@pDescription"].Value = "" ;
							sqlCmd.Parameters["@pType"].Value = 0 ;
							sqlCmd.Parameters["@pLocalID"].Value = 0 ;

							sqlCmd.ExecuteNonQuery() ;


							// Only @pType and @pLocalID are reset here, because the script reads
							// nothing else.
							sqlCmd.CommandText = sbGlobal.ToString() ;
						
							sqlCmd.Parameters["@pType"].Value = Convert.ToInt32(aUri.Type) ;
							sqlCmd.Parameters["@pLocalID"].Value = iLocalID ;


							sqlCmd.ExecuteNonQuery() ;

							// Deletes the local row by path from the table that matches the uri
							// type.
							switch (aUri.Type) 
							{
								case FileType :
									sqlCmd.CommandText = sbFile.ToString() ;
									break ;
								case FolderType :
									sqlCmd.CommandText = sbFolder.ToString() ;
									break ;
								case WebType :
									sqlCmd.CommandText = sbWeb.ToString() ;
									break ;
							}
							sqlCmd.Parameters["@pPath"].Value = aUri.Path ;

							sqlCmd.ExecuteNonQuery() ;

							ok = true ;
						}
						catch (Exception e)
						{
							ok = false ;
							if (DBConnection.dbLog != null) 
							{
								DBConnection.dbLog.Write("MagicFolder.SaveUriToDatabase():\t" + e.Message) ;
								DBConnection.dbLog.Write("Failed To Save " + aUri.Path) ;
							}
						}
					}
					if (sqlCmd != null) { sqlCmd.Dispose() ; }
				}
				catch(Exception e)
				{
					ok = false ;
					// Database errors are reported with a message box and not rethrown, so the
					// method returns false.
					MessageBox.Show(e.Message + "Failed to load files to Magic Folder.");
				}
				finally
				{
					if (connection != null && connection.State != ConnectionState.Closed) { connection.Close(); }
				}
			}
			finally
			{
				if (connection != null) 
				{
					connection.Dispose() ;
				}
			}
			if (ok) { return true ; }
			else { return false ; }
		}
		/// <summary>
		/// Changes the uri in the current magic folder.
		/// </summary>
		/// <returns>True if uri is changed successfully, false otherwise</returns>
		public bool RenameUriToDatabase(bool exactMatch, System.ComponentModel.BackgroundWorker worker, System.ComponentModel.DoWorkEventArgs e)
		{
			// Applies path changes from the uri list, where OldPath names the stored path and Path
			// the new one. Files and folders are renamed in place when the new path is free, or
			// else merged into the entry already there. Folder renames also rewrite the paths of
			// files stored under the old folder. Progress and cancellation go through worker and e
			// when both are given, and any exception shows a message box and is rethrown.
			bool ok = false ;
			if (uris_ == null) { return false ; }

			// The lookups here read @pPath, the new path, so the LocalID and GlobalID found below
			// belong to an entry already stored under the new name, or are 0 when none is.
			StringBuilder sbGetFileLocalID = new StringBuilder() ;
			sbGetFileLocalID.Append("	DECLARE @cnt as INTEGER;") ;
			sbGetFileLocalID.Append("	SELECT @cnt = COUNT(*) FROM FileTable WHERE Path=@pPath;") ;
			sbGetFileLocalID.Append("	IF (@cnt > 0)") ;
			sbGetFileLocalID.Append("		Select Top 1 LocalID FROM FileTable	WHERE Path=@pPath") ;
			sbGetFileLocalID.Append("	ELSE") ;
			sbGetFileLocalID.Append("		Select 0") ;

			StringBuilder sbGetFolderLocalID = new StringBuilder() ;
			sbGetFolderLocalID.Append("	DECLARE @cnt as INTEGER;") ;
			sbGetFolderLocalID.Append("	SELECT @cnt = COUNT(*) FROM FolderTable WHERE Path=@pPath;") ;
			sbGetFolderLocalID.Append("	IF (@cnt > 0)") ;
			sbGetFolderLocalID.Append("		Select Top 1 LocalID FROM FolderTable WHERE Path=@pPath") ;
			sbGetFolderLocalID.Append("	ELSE") ;
			sbGetFolderLocalID.Append("		Select 0") ;

			StringBuilder sbGetWebLocalID = new StringBuilder() ;
			sbGetWebLocalID.Append("	DECLARE @cnt as INTEGER;") ;
			sbGetWebLocalID.Append("	SELECT @cnt = COUNT(*) FROM WebPage WHERE URL=@pPath;") ;
			sbGetWebLocalID.Append("	IF (@cnt > 0)") ;
			sbGetWebLocalID.Append("		Select Top 1 LocalID FROM WebPage WHERE URL=@pPath") ;
			sbGetWebLocalID.Append("	ELSE") ;
			sbGetWebLocalID.Append("		Select 0") ;
			
			StringBuilder sbGetGlobalID = new StringBuilder() ;
			sbGetGlobalID.Append(" DECLARE @cnt as INTEGER;") ;
			sbGetGlobalID.Append(" SELECT @cnt = COUNT(*) FROM GlobalID WHERE LocalID=@pLocalID AND Type=@pType;") ;
			sbGetGlobalID.Append(" IF (@cnt > 0)") ;
			sbGetGlobalID.Append("		Select Top 1 GlobalID FROM GlobalID WHERE LocalID=@pLocalID AND Type=@pType") ;
			sbGetGlobalID.Append(" ELSE") ;
			sbGetGlobalID.Append("		Select 0") ;

			// Acts on the stored @pOldPath row. When @pPath is not yet in FileTable the row is
			// renamed and its Description set. Otherwise links to the old entry's GlobalID move to
			// @pToGlobalID for folders not already linked to it, and the remaining old links, the
			// old GlobalID row and the old FileTable row are deleted.
			StringBuilder sbFile = new StringBuilder() ;
			sbFile.Append(" DECLARE @cnt as INTEGER;") ;
			sbFile.Append(" DECLARE @cnt2 as INTEGER;") ;
			sbFile.Append(" SELECT @cnt = COUNT(*) FROM FileTable WHERE Path=@pOldPath;") ;
			sbFile.Append(" IF (@cnt > 0)") ;
			sbFile.Append("         SELECT @cnt2 = COUNT(*) FROM FileTable WHERE Path=@pPath;") ;
			sbFile.Append("         IF (@cnt2 = 0)") ;
			sbFile.Append("					UPDATE FileTable") ;
			sbFile.Append("					SET Path = @pPath, Description = @pDescription") ;
			sbFile.Append("					WHERE Path=@pOldPath;") ;
			sbFile.Append("				ELSE") ;
			sbFile.Append("					UPDATE Network") ;
			sbFile.Append("					SET ToGlobalID=@pToGlobalID") ;
			sbFile.Append("					WHERE ToGlobalID IN ") ;
			sbFile.Append("					(SELECT ALL GlobalID FROM GlobalID WHERE Type=@pType AND LocalID IN") ;
			sbFile.Append("					(Select ALL LocalID FROM FileTable WHERE Path=@pOldPath))") ;
			sbFile.Append("					AND FromGlobalID NOT IN") ;
			sbFile.Append("					(SELECT ALL FromGlobalID FROM Network WHERE ToGlobalID=@pToGlobalID);") ;
			sbFile.Append("					DELETE FROM Network WHERE ToGlobalID IN") ;
			sbFile.Append("					(SELECT ALL GlobalID FROM GlobalID WHERE Type=@pType AND LocalID IN") ;
			sbFile.Append("					(Select ALL LocalID FROM FileTable WHERE Path=@pOldPath));") ;
			sbFile.Append("					DELETE FROM GlobalID WHERE Type=@pType AND LocalID IN") ;
			sbFile.Append("					(Select ALL LocalID FROM FileTable WHERE Path=@pOldPath);") ;
			sbFile.Append("					DELETE FROM FileTable WHERE Path=@pOldPath;") ;

			// Same rename-or-merge script as for files, run against FolderTable.
			StringBuilder sbFolder = new StringBuilder() ;
			sbFolder.Append(" DECLARE @cnt as INTEGER;") ;
			sbFolder.Append(" DECLARE @cnt2 as INTEGER;") ;
			sbFolder.Append(" SELECT @cnt = COUNT(*) FROM FolderTable WHERE Path=@pOldPath;") ;
			sbFolder.Append(" IF (@cnt > 0)") ;
			sbFolder.Append("         SELECT @cnt2 = COUNT(*) FROM FolderTable WHERE Path=@pPath;") ;
			sbFolder.Append("         IF (@cnt2 = 0)") ;
			sbFolder.Append("					UPDATE FolderTable") ;
			sbFolder.Append("					SET Path = @pPath, Description = @pDescription") ;
			sbFolder.Append("					WHERE Path=@pOldPath;") ;
			sbFolder.Append("				ELSE") ;
			sbFolder.Append("					UPDATE Network") ;
			sbFolder.Append("					SET ToGlobalID=@pToGlobalID") ;
			sbFolder.Append("					WHERE ToGlobalID IN ") ;
			sbFolder.Append("					(SELECT ALL GlobalID FROM GlobalID WHERE Type=@pType AND LocalID IN") ;
			sbFolder.Append("					(Select ALL LocalID FROM FolderTable WHERE Path=@pOldPath))") ;
			sbFolder.Append("					AND FromGlobalID NOT IN") ;
			sbFolder.Append("					(SELECT ALL FromGlobalID FROM Network WHERE ToGlobalID=@pToGlobalID);") ;
			sbFolder.Append("					DELETE FROM Network WHERE ToGlobalID IN") ;
			sbFolder.Append("					(SELECT ALL GlobalID FROM GlobalID WHERE Type=@pType AND LocalID IN") ;
			sbFolder.Append("					(Select ALL LocalID FROM FolderTable WHERE Path=@pOldPath));") ;
			sbFolder.Append("					DELETE FROM GlobalID WHERE Type=@pType AND LocalID IN") ;
			sbFolder.Append("					(Select ALL LocalID FROM FolderTable WHERE Path=@pOldPath);") ;
			sbFolder.Append("					DELETE FROM FolderTable WHERE Path=@pOldPath;") ;

			// Returns the LocalIDs of FileTable rows whose Path matches @pOldPath as a LIKE
			// pattern, or a single 0 row when none match.
			StringBuilder sbGetFilesInFolder = new StringBuilder() ;
			sbGetFilesInFolder.Append(" DECLARE @cnt as INTEGER;") ;
			sbGetFilesInFolder.Append(" SELECT @cnt = COUNT(*) FROM FileTable WHERE Path LIKE @pOldPath;") ;
			sbGetFilesInFolder.Append(" IF (@cnt > 0)") ;
			sbGetFilesInFolder.Append("			SELECT ALL LocalID FROM FileTable WHERE Path LIKE @pOldPath;") ;
			sbGetFilesInFolder.Append("	ELSE") ;
			sbGetFilesInFolder.Append("			SELECT 0 LocalID") ;



			// Returns false before connecting when the connection string is missing.
			if (connectionString == "" || connectionString == null) { return false ; }
			int iLocalID, iGlobalID ;
			using (VistaDBConnection connection = new VistaDBConnection(connectionString))
			{
				if (connection == null)
				{
					return false;
				}

				try 
				{

					for (int j = 0 ;j <10; j++)
					{
						if (connection.State == ConnectionState.Closed)
						{
							connection.Open();
						}
						else if ((connection.State == ConnectionState.Open)
							|| (connection.State == ConnectionState.Connecting))
						{
							break ;
						}
						System.Threading.Thread.Sleep(200);
					}

					VistaDBCommand  sqlCmd = connection.CreateCommand();
					sqlCmd.Connection = connection ;
					VistaDBParameter myParameter = sqlCmd.Parameters.Add("@pPath", VistaDBType.NVarChar, 1000) ;
					myParameter.Direction = ParameterDirection.Input ;
					myParameter = sqlCmd.Parameters.Add("@pOldPath", VistaDBType.NVarChar, 1000) ;
					myParameter.Direction = ParameterDirection.Input ;
					myParameter = sqlCmd.Parameters.Add("@pDescription", VistaDBType.NVarChar, 1000) ;
					myParameter.Direction = ParameterDirection.Input ;
					myParameter = sqlCmd.Parameters.Add("@pType", VistaDBType.TinyInt) ;
					myParameter.Direction = ParameterDirection.Input ;
					myParameter = sqlCmd.Parameters.Add("@pLocalID", VistaDBType.BigInt) ;
					myParameter.Direction = ParameterDirection.Input ;
					myParameter = sqlCmd.Parameters.Add("@pFromGlobalID", VistaDBType.BigInt) ;
					myParameter.Direction = ParameterDirection.Input ;
					myParameter = sqlCmd.Parameters.Add("@pToGlobalID", VistaDBType.BigInt) ;
					myParameter.Direction = ParameterDirection.InputOutput ;
					// Counts processed uris for progress; with four uris the reports are 25, 50,
					// 75 and 100.
					int index = 0 ;
					foreach (MagicFolderUri aUri in uris_)
					{
						index ++;
						//Report progress
						if (  (worker != null )
							&& (e != null ) )
						{
							// Cancellation sets e.Cancel and leaves the loop. ok keeps its last
							// value, so cancelling before the first uri completes returns false.
							if (worker.CancellationPending) 
							{
								e.Cancel = true ;
								break ;
							}
							else 
							{
								worker.ReportProgress(index * 100 / uris_.Count) ;
							}
						}


						string path1 ;
						// Chooses the Description stored with the rename: the Title when given,
						// else the file name of a rooted path (C:\docs\a.txt gives a.txt), else
						// the whole unrooted path.
						if (System.IO.Path.IsPathRooted(aUri.Path)) 
						{
							if (aUri.Title == null || aUri.Title == "") 
							{
								path1 = System.IO.Path.GetFileName(aUri.Path) ;
							}
							else 
							{
								path1 = aUri.Title ;
							}
						}
						else 
						{
							if (aUri.Title == null || aUri.Title == "") 
							{
								path1 = aUri.Path ;
							}
							else 
							{
								path1 = aUri.Title ;
							}
						}


						try 
						{
							switch (aUri.Type) 
							{
								case FileType :
									sqlCmd.CommandText = sbGetFileLocalID.ToString() ;
									break ;
								case FolderType :
									sqlCmd.CommandText = sbGetFolderLocalID.ToString() ;
									break ;
								case WebType :
									sqlCmd.CommandText = sbGetWebLocalID.ToString() ;
									break ;
							}
							// @pOldPath is set here too, though only the rename scripts read it.
							sqlCmd.Parameters["@pPath"].Value = aUri.Path ;
							sqlCmd.Parameters["@pOldPath"].Value = aUri.OldPath ;
							sqlCmd.Parameters["@pDescription"].Value = path1 ;
							sqlCmd.Parameters["@pType"].Value = Convert.ToInt32(aUri.Type) ;
							sqlCmd.Parameters["@pLocalID"].Value = 0 ;
							sqlCmd.Parameters["@pFromGlobalID"].Value = 0 ;
							sqlCmd.Parameters["@pToGlobalID"].Value = 0 ;


							string sLocalID = null ;
							object o = sqlCmd.ExecuteScalar() ;

							if (o != null) 
							{
								sLocalID = o.ToString() ;
							}
							if (sLocalID != null || sLocalID != "") 
							{
								iLocalID = Convert.ToInt32(sLocalID) ;
							}
							else
							{
								iLocalID = 0 ;
							}

							sqlCmd.CommandText = sbGetGlobalID.ToString() ;
							// With no entry under the new path, iGlobalID stays 0 and no GlobalID
							// lookup is made.
							if (iLocalID > 0) 
							{
								sqlCmd.Parameters["@pLocalID"].Value = iLocalID ;
								sqlCmd.Parameters["@pType"].Value = Convert.ToInt32(aUri.Type) ;
								sqlCmd.Parameters["@pPath"].Value = aUri.Path ;
								sqlCmd.Parameters["@pDescription"].Value = path1 ;
								sqlCmd.Parameters["@pFromGlobalID"].Value = 0 ;
								sqlCmd.Parameters["@pToGlobalID"].Value = 0 ;


								o = sqlCmd.ExecuteScalar() ;
								if (o != null) 
								{
									iGlobalID = Convert.ToInt32(o.ToString()) ;
								}
								else
								{ 
									iGlobalID = 0 ;
								}
								// A GlobalID found for the new path becomes @pToGlobalID, the
								// merge target for the rename script.
								if (iGlobalID > 0) 
								{
									sqlCmd.Parameters["@pToGlobalID"].Value = iGlobalID ;
								}

							}
							else 
							{
								iGlobalID = 0 ;
							}

							// Web pages have no rename script: a null CommandText skips execution,
							// so a WebType entry counts as done without a database change.
							switch (aUri.Type) 
							{
								case FileType :
									sqlCmd.CommandText = sbFile.ToString() ;
									break ;
								case FolderType :
									sqlCmd.CommandText = sbFolder.ToString() ;
									break ;
								case WebType:
									sqlCmd.CommandText = null ;
									break ;
							}
							// Runs the rename-or-merge script for files and folders, with
							// @pToGlobalID set to the new path's GlobalID or to 0 when there is
							// none.
							if (sqlCmd.CommandText != null)
							{
								sqlCmd.Parameters["@pLocalID"].Value = iLocalID ;
								sqlCmd.Parameters["@pOldPath"].Value = aUri.OldPath ;
								sqlCmd.Parameters["@pType"].Value = Convert.ToInt32(aUri.Type) ;
								sqlCmd.Parameters["@pPath"].Value = aUri.Path ;
								sqlCmd.Parameters["@pDescription"].Value = path1 ;
								sqlCmd.Parameters["@pFromGlobalID"].Value = 0 ;
								sqlCmd.Parameters["@pToGlobalID"].Value = iGlobalID ;

								sqlCmd.ExecuteNonQuery() ;
							}
							// After a folder rename, files whose stored path lies under the old
							// folder are moved to the same relative place under the new one.
							if (aUri.Type == FolderType) 
							{
								//add the slashes if not at the end
								string oldpath = aUri.OldPath ;
								// Ending both paths with the separator makes the comparisons below
								// match whole folder names, so C:\docs\ is not a prefix of
								// C:\docs2\x.txt.
								if (!oldpath.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString())) 
								{
									oldpath = oldpath + System.IO.Path.DirectorySeparatorChar.ToString() ;
								}
								string newpath = aUri.Path ;
								if (!newpath.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString())) 
								{
									newpath = newpath + System.IO.Path.DirectorySeparatorChar.ToString() ;
								}

								//get the files in this folder
								ArrayList fileIDs = new ArrayList() ;


								string query = sbGetFilesInFolder.ToString() ;
								// The LIKE uses the old path without the added separator, so
								// sibling folders sharing the prefix are fetched too. The checks
								// below skip those files.
								sqlCmd.Parameters["@pOldPath"].Value = aUri.OldPath + "%" ;

								sqlCmd.CommandText = query ;
								using(VistaDBDataReader myReader = sqlCmd.ExecuteReader())
								{
									try 
									{
										while (myReader.Read()) 
										{
											fileIDs.Add(myReader["LocalID"].ToString()) ;
										}
									}
									catch (Exception e2)
									{
										string s = e2.Message ;
										throw e2 ; 
									}
								}
								// File progress restarts and runs over fileIDs; with 200 files the
								// first report is 0 (1 * 100 / 200 in integer division) and the
								// last is 100.
								int index2 = 0 ;
								foreach (string fileid in fileIDs)
								{
									index2 ++ ;
									//Report progress
									if (  (worker != null )
										&& (e != null ) )
									{
										if (worker.CancellationPending) 
										{
											e.Cancel = true ;
											// This break leaves only the file loop; the uri loop
											// sees the same pending cancellation on its next pass
											// and stops there.
											break ;
										}
										else 
										{
											worker.ReportProgress(index2 * 100 / fileIDs.Count) ;
										}
									}

									try 
									{

										sqlCmd.CommandText = "SELECT Path FROM FileTable WHERE LocalID=" + 
											fileid ;
										string path = "" ;
										o = sqlCmd.ExecuteScalar() ;
										if (o != null) 
										{
											path = o.ToString() ;
										}
					
										// path1 now holds the file's new full path; every branch
										// below either sets it or continues, so an empty value is
										// not written.
										path1 = "" ;

										// exactMatch moves only files directly inside the old
										// folder and compares case-insensitively. With oldpath
										// C:\a\ and newpath C:\b\, C:\a\f.txt becomes C:\b\f.txt,
										// while C:\a\sub\g.txt is skipped.
										if (exactMatch) 
										{
											string str_name = System.IO.Path.GetDirectoryName(path) ;
											//use the full path
											
											if (str_name.ToLower() + System.IO.Path.DirectorySeparatorChar.ToString() == oldpath.ToLower()) 
											{
												path1 = newpath + System.IO.Path.GetFileName(path) ; 
												if (DBConnection.dbLog != null) 
												{
													DBConnection.dbLog.Write("##### Changing file directory to : " + path1) ;
													DBConnection.dbLog.Write("file dir = " + str_name + ", oldpath = " + oldpath + ", newpath = " + newpath) ;
												}
											}
											else continue ;
										}
										else 
										{
											//use the directory following the old folder path
											int i = path.ToLower().IndexOf(oldpath.ToLower()) ;
											// Keeps the text after the first case-insensitive
											// occurrence of oldpath: C:\a\sub\g.txt with oldpath
											// C:\a\ gives i = 0 and becomes C:\b\sub\g.txt. When
											// the match reaches the end of the path, the new
											// folder path alone is used.
											if (i + oldpath.Length >= path.Length) 
											{
												path1 = newpath ;
											}
											else if (i > -1) 
											{
												path1 = newpath + path.Substring(i + oldpath.Length) ;
											}
											else continue ;											

											if (DBConnection.dbLog != null) 
											{
												DBConnection.dbLog.Write("##### Changing file directory to : " + path1) ;
												DBConnection.dbLog.Write("fileid = " + fileid + ", oldpath = " + oldpath + ", newpath = " + newpath) ;
											}
										}
										
										// Checks whether a FileTable row already holds the new
										// path; @pPath keeps path1 for the UPDATE statements
										// below.
										sqlCmd.CommandText = "SELECT LocalID FROM FileTable WHERE Path=@pPath";
										sqlCmd.Parameters["@pPath"].Value = path1 ;
										o = sqlCmd.ExecuteScalar() ;
										string str_curr_id = "" ;
										if (o != null) 
										{
											str_curr_id = o.ToString() ;
										}
										// The new path is taken, and the target's GlobalID decides
										// between replacing the bare target row and merging the
										// moving file into it.
										if (str_curr_id != null && str_curr_id!="")
										{
											sqlCmd.CommandText = "SELECT GlobalID FROM GlobalID WHERE Type=" + 
												FileType + " AND LocalID=" +
												str_curr_id ;
											string sGlobalID = "" ;
											o = sqlCmd.ExecuteScalar() ;
											if (o != null) 
											{
												sGlobalID = o.ToString() ;
											}
											// The target row has no GlobalID, so it is deleted and
											// the moving file row takes over its path through
											// @pPath.
											if (sGlobalID == null || sGlobalID == "")
											{
												sqlCmd.CommandText = "DELETE FROM FileTable WHERE LocalID=" + 
													str_curr_id ;
												sqlCmd.ExecuteNonQuery() ;

												sqlCmd.CommandText = "SELECT Path FROM FileTable WHERE LocalID=" + 
													fileid ;
												o = sqlCmd.ExecuteScalar() ;
												if (o != null) 
												{
													path = o.ToString() ;
												}
												else path = "";

												query = "UPDATE FileTable " ;
												query = query + "SET Path=@pPath" ;
												query = query + " WHERE LocalID=" ;
												query = query + fileid ;
												sqlCmd.CommandText = query ;

												sqlCmd.ExecuteNonQuery() ;
											}
											else 
											{
												// The target row has a GlobalID, so the moving
												// file's GlobalID is looked up to merge its links
												// into the target.
												sqlCmd.CommandText = "SELECT GlobalID FROM GlobalID WHERE Type=" + 
													FileType + " AND LocalID=" +
													fileid ;
												string sFromGlobalID = "" ;
												o = sqlCmd.ExecuteScalar() ;
												if (o != null) 
												{
													sFromGlobalID = o.ToString() ;
												}
												if (sFromGlobalID != null && sFromGlobalID != "")
												{
													
													// Repoints links from the moving file to the target
													// for folders not already linked to the target. It
													// then deletes the leftover links, the moving file's
													// GlobalID row and its FileTable row, leaving one
													// entry under the new path.
													sqlCmd.CommandText = "UPDATE Network SET ToGlobalID=" + 
														sGlobalID + " WHERE ToGlobalID=" +
														sFromGlobalID +
														" AND FromGlobalID NOT IN " +
														"(    SELECT FromGlobalID FROM Network WHERE " +
														"        FromGlobalID IN ( SELECT FromGlobalID FROM Network WHERE ToGlobalID=" +
														sFromGlobalID +
														")" +
														"       AND ToGlobalID=" +
														sGlobalID + 
														"); " +
														"DELETE FROM Network WHERE ToglobalID=" +
														sFromGlobalID + "; " +
														"DELETE FROM GlobalID WHERE GlobalID=" +
														sFromGlobalID + "; " +
														"DELETE FROM FileTable WHERE LocalID=" +
														fileid ;

													sqlCmd.ExecuteNonQuery() ;
												}
												else 
												{
													// The moving file has no GlobalID, so its row is
													// dropped and the existing target stays.
													sqlCmd.CommandText = "DELETE FROM FileTable WHERE LocalID=" + 
														fileid ;
													sqlCmd.ExecuteNonQuery() ;
												}

											}
										}
										else 
										{
											// The new path is free, so the file row is renamed in
											// place and keeps its LocalID and links.
											query = "UPDATE FileTable " ;
											query = query + "SET Path=@pPath" ;
											query = query + " WHERE LocalID=" ;
											query = query + fileid ;
											sqlCmd.CommandText = query ;

											sqlCmd.ExecuteNonQuery() ;
										}
									
									}
									catch
									{
										throw ;
									}

									
								}
							}

							// Reached after the uri's rename and any folder file moves; an
							// exception on any uri skips this and propagates.
							ok = true ;
						}
						catch(Exception ex)
						{
							throw ex ;
						}
					}
					if (sqlCmd != null) { sqlCmd.Dispose() ; }
				}
				catch(Exception ex)
				{
					// Shows the error and rethrows; changes already made for earlier uris stay in
					// the database.
					ok = false ;
					MessageBox.Show(ex.Message + "Failed to load files to Magic Folder.");
					throw ex ;
				}
				finally
				{
					if (connection != null && connection.State != ConnectionState.Closed) { connection.Close(); }
				}
			}
			if (ok) { return true ; }
			else { return false ; }
		}
		/// <summary>
		/// Returns FileTable rows whose Path starts with folder, newest LastAccess first. It
		/// returns null for an empty or unrooted folder, a missing connection string or a read
		/// error.
		/// </summary>
		public ArrayList SearchFilesWithinAFolder(string folder)
		{
			bool ok = true ;

			ArrayList alist = new ArrayList() ;
			//check if this is a valid folder Path
			try 
			{
				if (folder == null || folder == "") 
				{
					return null ;
				}
				// Only rooted paths are searched; any exception from these checks also returns
				// null.
				if (!System.IO.Path.IsPathRooted(folder)) 
				{
					return null ;
				}
			}
			catch 
			{
				return null ;
			}

			if (connectionString == "" || connectionString == null) { return null ; }
			using (VistaDBConnection connection = new VistaDBConnection(connectionString))
			{

				if (connection == null) { return null; }
				try 
				{

					for (int j = 0 ;j <10; j++)
					{
						if (connection.State == ConnectionState.Closed)
						{
							connection.Open();
						}
						else if ((connection.State == ConnectionState.Open)
							|| (connection.State == ConnectionState.Connecting))
						{
							break ;
						}

						System.Threading.Thread.Sleep(200);
					}

					VistaDBCommand cmd = connection.CreateCommand();
					cmd.Connection = connection ;
					string myquery = "SELECT Path, Description, LastAccess FROM FileTable WHERE " ;

					myquery = myquery + "Path LIKE @pPath ORDER BY lastaccess DESC";
					// The trailing % makes this a prefix match, so C:\a also returns rows under
					// C:\ab.
					cmd.Parameters.Add("@pPath", VistaDBType.NVarChar, 1000).Value = folder + "%" ;
					cmd.CommandText = myquery ;
					VistaDBDataReader myReader = cmd.ExecuteReader() ;

					try 
					{
						MagicFileType f = new MagicFileType() ;
						while (myReader.Read()) 
						{
							f.Path = myReader["Path"].ToString() ;
							f.Time = myReader["LastAccess"].ToString() ;
							f.Description = myReader["Description"].ToString() ;
							f.Type="file" ;
							alist.Add(f) ;
						}
					}
					catch (Exception e2)
					{
						// A read error discards the rows gathered so far: ok becomes false and
						// null is returned.
						string s = e2.Message ;
						ok = false ;
					}
					finally 
					{
						if (myReader != null) { myReader.Close(); }
						if (cmd != null) { cmd.Dispose() ; }
					}
				}
				catch(Exception e)
				{
					// Connection or query errors show a message box and return null instead of
					// throwing.
					MessageBox.Show(e.Message + "Failed to load files to Magic Folder.");
					ok = false ;
				}
				finally
				{
					if (connection != null && connection.State != ConnectionState.Closed) { connection.Close(); }
				}
			}
			if (ok) { return alist ; }
			else { return null ; }
		}
		/// <summary>
		/// Searches matching files in the database based on keywords provided
		/// </summary>
		/// <param Name="s">Keywords</param>
		public System.Collections.ArrayList SearchFilesInDatabase(string s, System.ComponentModel.BackgroundWorker worker, 
			System.ComponentModel.DoWorkEventArgs e)
		{
			// Matches FileTable paths that contain every space-separated keyword and returns up to
			// 500 rows, newest LastAccess first. It returns null when the keywords or the
			// connection string are missing or a read fails.
			bool ok = true ;

			System.Collections.ArrayList alist = new ArrayList() ;

			string[] keywords = null ;
			if (s == null || s == "") 
			{
				ok = false  ;
			}
			else 
			{
				ok = true ;
				// Splitting on single spaces yields empty tokens for repeated spaces, which the
				// loop below skips; a leading space makes the first token empty and abandons the
				// search. Traced: "tax  report" gives tax, "" and report and two LIKE clauses,
				// while " report" returns null.
				keywords = s.Split(new char[]{' '}) ;
				if (keywords == null || keywords[0] == "" || keywords[0] == null) 
				{
					ok = false ;
				}
			}
			if (connectionString == "" || connectionString == null) { return null ; }
			using (VistaDBConnection connection = new VistaDBConnection(connectionString))
			{

				if (connection == null) { return null; }
				try 
				{

					for (int j = 0 ;j <10; j++)
					{
						if (connection.State == ConnectionState.Closed)
						{
							connection.Open();
						}
						else if ((connection.State == ConnectionState.Open)
							|| (connection.State == ConnectionState.Connecting))
						{
							break ;
						}

						System.Threading.Thread.Sleep(200);
					}

					VistaDBCommand cmd = connection.CreateCommand();
					cmd.Connection = connection ;

					// When ok is false the connection is opened but no query runs, and the method
					// returns null.
					if (ok)
					{
						string myquery = "SELECT TOP 500 Path, Description, LastAccess FROM FileTable WHERE " ;

						int iKeyword = 0 ;
						foreach (string strKeyword in keywords) 
						{
							if (strKeyword != null && strKeyword != "") 
							{
								if (iKeyword == 0) 
								{
									myquery = myquery + "Path LIKE @pKeyword" + iKeyword ;
								}
								else 
								{
									myquery = myquery + " AND Path LIKE @pKeyword" + iKeyword ;
								}
								// Each keyword gets its own parameter wrapped in %, so every
								// keyword must appear somewhere in Path. For tax report this gives
								// Path LIKE @pKeyword0 AND Path LIKE @pKeyword1, with values %tax%
								// and %report%.
								cmd.Parameters.Add("@pKeyword" + iKeyword, VistaDBType.NVarChar, 1000).Value = "%" + strKeyword + "%" ;
								iKeyword ++ ;
							}
						}
						myquery = myquery + " ORDER BY lastaccess DESC";
						cmd.CommandText = myquery ;
						VistaDBDataReader myReader = cmd.ExecuteReader() ;

						try 
						{
							MagicFileType f = new MagicFileType() ;
							int index = 0 ;
							while (myReader.Read()) 
							{
								index ++ ;
								// index cycles 1 to 10 and back to 0, so progress reports run 10,
								// 20, ..., 100, 0, 10 and so on as a repeating pulse rather than a
								// percentage of rows.
								if (index >10) 
								{
									index = 0 ;
								}

								//Report progress
								if (worker.CancellationPending) 
								{
									e.Cancel = true ;
									break ;
								}

								// worker and e are used here without null checks, so callers must
								// pass both whenever the query can return rows.
								worker.ReportProgress(index * 10) ;

								f.Path = myReader["Path"].ToString() ;
								f.Time = myReader["LastAccess"].ToString() ;
								f.Description = myReader["Description"].ToString() ;
								f.Type="file" ;
								alist.Add(f) ;
							}
						}
						catch (Exception e2)
						{
							string s2 = e2.Message ;
							ok = false ;
						}
						finally 
						{
							if (myReader != null) { myReader.Close(); }
							if (cmd != null) { cmd.Dispose() ; }
						}
					}
				}
				catch(Exception ex)
				{
					ok = false ;
					MessageBox.Show(ex.Message + "Failed to load files to Magic Folder.");
				}
				finally
				{
					if (connection != null && connection.State != ConnectionState.Closed) { connection.Close(); }
				}
			}
			if (ok) { return alist ; }
			else { return null ; }
		}
		/// <summary>
		/// Search matching web pages based on keywords given
		/// </summary>
		/// <param Name="s">Keywords</param>
		/// <returns>The matching web pages, or null if the search failed</returns>
		public ArrayList SearchWebInDatabase(string s, System.ComponentModel.BackgroundWorker worker, 
			System.ComponentModel.DoWorkEventArgs e)
		{
			// Matches WebPage rows whose URL contains every keyword or whose Title contains every
			// keyword, up to 500 rows, newest first.
			bool ok = true ;

			ArrayList alist = new ArrayList() ;
			string[] keywords = null ;
			if (s == null || s == "") 
			{
				ok = false  ;
			}
			else 
			{
				ok = true ;
				keywords = s.Split(new char[]{' '}) ;
				if (keywords == null || keywords[0] == "" || keywords[0] == null) 
				{
					ok = false ;
				}
			}

			if (connectionString == "" || connectionString == null) { return null ; }
			using (VistaDBConnection connection = new VistaDBConnection(connectionString))
			{

				if (connection == null) { return null; }
				try 
				{

					for (int j = 0 ;j <10; j++)
					{
						if (connection.State == ConnectionState.Closed)
						{
							connection.Open();
						}
						else if ((connection.State == ConnectionState.Open)
							|| (connection.State == ConnectionState.Connecting))
						{
							break ;
						}
						System.Threading.Thread.Sleep(200);
					}

					VistaDBCommand cmd = connection.CreateCommand();
					cmd.Connection = connection ;

					if (ok) 
					{

						string myquery = "SELECT TOP 500 URL, Title, LastAccess FROM WebPage WHERE " ;
						//match the url
						int iKeyword = 0 ;
						foreach (string strKeyword in keywords) 
						{
							if (strKeyword != null && strKeyword != "") 
							{
								if (iKeyword == 0) 
								{
									myquery = myquery + "(URL LIKE @pKeyword" + iKeyword ;
								}
								else 
								{
									myquery = myquery + " AND URL LIKE @pKeyword" + iKeyword ;
								}
								cmd.Parameters.Add("@pKeyword" + iKeyword, VistaDBType.NVarChar, 1000).Value = "%" + strKeyword + "%" ;
								iKeyword ++ ;
							}
						}
						// Closes the URL group; the Title group below reuses the same parameters
						// by index and adds none. For tax report the filter is (URL LIKE
						// @pKeyword0 AND URL LIKE @pKeyword1) OR (Title LIKE @pKeyword0 AND Title
						// LIKE @pKeyword1).
						myquery = myquery + ")";
						//match the title
						iKeyword = 0 ;
						foreach (string strKeyword in keywords) 
						{
							if (strKeyword != null && strKeyword != "") 
							{
								if (iKeyword == 0) 
								{
									myquery = myquery + " OR (Title LIKE @pKeyword" + iKeyword ;
								}
								else 
								{
									myquery = myquery + " AND Title LIKE @pKeyword" + iKeyword ;
								}
								iKeyword ++ ;
							}
						}
						myquery = myquery + ")";
						myquery = myquery + " ORDER BY lastaccess DESC";
						cmd.CommandText = myquery ;
						VistaDBDataReader myReader = cmd.ExecuteReader() ;

						try 
						{
							MagicFileType f = new MagicFileType() ;
							int index = 0 ;
							while (myReader.Read()) 
							{
								index ++ ;
								if (index >10) 
								{
									index = 0 ;
								}

								//Report progress
								if (worker.CancellationPending) 
								{
									e.Cancel = true ;
									break ;
								}

								worker.ReportProgress(index * 10) ;
								f.Path = myReader["URL"].ToString() ;
								f.Time = myReader["LastAccess"].ToString() ;
								f.Description = myReader["Title"].ToString() ;
								// Web results carry the URL in Path and the Title in Description.
								f.Type="web" ;
								alist.Add(f) ;
							}
						}
						catch (Exception e2)
						{
							string s2 = e2.Message ;
							ok = false ;
						}
						finally 
						{
							if (myReader != null) { myReader.Close(); }
							if (cmd != null) { cmd.Dispose() ; }
						}
					}
				}
				catch(Exception ex)
				{
					ok = false ;
					MessageBox.Show(ex.Message + "Failed to load files to Magic Folder.");
				}
				finally
				{
					if (connection != null && connection.State != ConnectionState.Closed) { connection.Close(); }
				}
			}
			if (ok) { return alist ; }
			else { return null ; }
		}

		/// <summary>
		/// Search matching folders based on keywords given
		/// </summary>
		/// <param Name="s">Keywords</param>
		/// <returns>The matching folders, or null if the search failed</returns>
		public ArrayList SearchFoldersInDatabase(string s, System.ComponentModel.BackgroundWorker worker, 
			System.ComponentModel.DoWorkEventArgs e)
		{
			// Same keyword search as SearchFilesInDatabase, run against FolderTable paths, with
			// results typed folder.
			bool ok = true ;

			ArrayList alist = new ArrayList() ;
			string[] keywords = null ;
			if (s == null || s == "") 
			{
				ok = false  ;
			}
			else 
			{
				ok = true ;
				keywords = s.Split(new char[]{' '}) ;
				if (keywords == null || keywords[0] == "" || keywords[0] == null) 
				{
					ok = false ;
				}
			}

			if (connectionString == "" || connectionString == null) { return null ; }
			using (VistaDBConnection connection = new VistaDBConnection(connectionString))
			{

				if (connection == null) { return null; }
				try 
				{

					for (int j = 0 ;j <10; j++)
					{
						if (connection.State == ConnectionState.Closed)
						{
							connection.Open();
						}
						else if ((connection.State == ConnectionState.Open)
							|| (connection.State == ConnectionState.Connecting))
						{
							break ;
						}
						System.Threading.Thread.Sleep(200);
					}

					VistaDBCommand cmd = connection.CreateCommand();
					cmd.Connection = connection ;

					if (ok) 
					{
						string myquery = "SELECT TOP 500 Path, Description, LastAccess FROM FolderTable WHERE " ;

						int iKeyword = 0 ;
						foreach (string strKeyword in keywords) 
						{
							if (strKeyword != null && strKeyword != "") 
							{
								if (iKeyword == 0) 
								{
									myquery = myquery + "Path LIKE @pKeyword" + iKeyword ;
								}
								else 
								{
									myquery = myquery + " AND Path LIKE @pKeyword" + iKeyword ;
								}
								cmd.Parameters.Add("@pKeyword" + iKeyword, VistaDBType.NVarChar, 1000).Value = "%" + strKeyword + "%" ;
								iKeyword ++ ;
							}
						}
						myquery = myquery + " ORDER BY lastaccess DESC";
						cmd.CommandText = myquery ;
						VistaDBDataReader myReader = cmd.ExecuteReader() ;

						try 
						{
							MagicFileType f = new MagicFileType() ;
							int index = 0 ;
							while (myReader.Read()) 
							{
								index ++ ;
								if (index >10) 
								{
									index = 0 ;
								}

								//Report progress
								if (worker.CancellationPending) 
								{
									e.Cancel = true ;
									break ;
								}

								worker.ReportProgress(index * 10) ;
								f.Path = myReader["Path"].ToString() ;
								f.Time = myReader["LastAccess"].ToString() ;
								f.Description = myReader["Description"].ToString() ;
								f.Type="folder" ;
								alist.Add(f) ;
							}
						}
						catch (Exception e2)
						{
							string s2 = e2.Message ;
							ok = false ;
						}
						finally 
						{
							if (myReader != null) { myReader.Close(); }
							if (cmd != null) { cmd.Dispose() ; }
						}
					}
				}
				catch(Exception ex)
				{
					ok = false ;
					MessageBox.Show(ex.Message + "Failed to load files to Magic Folder.");
				}
				finally
				{
					if (connection != null && connection.State != ConnectionState.Closed) { connection.Close(); }
				}
			}
			if (ok) { return alist ; }
			else { return null ; }
		}

		/// <summary>
		/// Search matching files based on directory given
		/// </summary>
		/// <param Name="s">Directory</param>
		/// <returns>The matching files, or null if the search failed</returns>
		public ArrayList SearchFoldersAndSubFoldersInDatabase(string s)
		{
			// Lists FileTable rows whose Path starts with s, ordered by Path descending, with no
			// row cap and no progress reporting. LastAccess is not selected, so Time is not
			// assigned.
			bool ok = true ;

			ArrayList alist = new ArrayList() ;
			if (s == null || s == "") 
			{
				ok = false  ;
			}
			else 
			{
				ok = true ;
			}

			if (connectionString == "" || connectionString == null) { return null ; }
			using (VistaDBConnection connection = new VistaDBConnection(connectionString))
			{

				if (connection == null) { return null; }
				try 
				{

					for (int j = 0 ;j <10; j++)
					{
						if (connection.State == ConnectionState.Closed)
						{
							connection.Open();
						}
						else if ((connection.State == ConnectionState.Open)
							|| (connection.State == ConnectionState.Connecting))
						{
							break ;
						}
						System.Threading.Thread.Sleep(200);
					}

					VistaDBCommand cmd = connection.CreateCommand();
					cmd.Connection = connection ;

					if (ok) 
					{
						string myquery = "SELECT Path, Description FROM FileTable WHERE " ;

						
						myquery = myquery + "Path LIKE @pPath" ;
						cmd.Parameters.Add("@pPath", VistaDBType.NVarChar, 1000).Value = s + "%" ;
						

						myquery = myquery + " ORDER BY Path DESC";
						cmd.CommandText = myquery ;
						VistaDBDataReader myReader = cmd.ExecuteReader() ;

						try 
						{
							MagicFileType f = new MagicFileType() ;
							while (myReader.Read()) 
							{
								f.Path = myReader["Path"].ToString() ;
								f.Description = myReader["Description"].ToString() ;
								f.Type="file" ;
								alist.Add(f) ;
							}
						}
						catch (Exception e2)
						{
							string s2 = e2.Message ;
							ok = false ;
						}
						finally 
						{
							if (myReader != null) { myReader.Close(); }
							if (cmd != null) { cmd.Dispose() ; }
						}
					}
				}
				catch(Exception e)
				{
					ok = false ;
					MessageBox.Show(e.Message + "Failed to load files to Magic Folder.");
				}
				finally
				{
					if (connection != null && connection.State != ConnectionState.Closed) { connection.Close(); }
				}
			}
			if (ok) { return alist ; }
			else { return null ; }
		}

		/// <summary>
		/// The three overloads differ only in which MagicFolderUri constructor they call. Each
		/// creates the list on first use and appends, so the same path can be added more than once.
		/// </summary>
		public void AddUri(string path) 
		{
			if (uris_ == null) 
			{
				uris_ = new ArrayList() ;
			}
			uris_.Add(new MagicFolderUri(path)) ;
		}
		public void AddUri(string path, string title) 
		{
			if (uris_ == null) 
			{
				uris_ = new ArrayList() ;
			}
			uris_.Add(new MagicFolderUri(path, title)) ;
		}
		/// <summary>
		/// Add a URI to the current Magic Folder
		/// </summary>
		/// <param Name="path">path to URI</param>
		/// <param Name="title">title of URI</param>
		/// <param Name="oldpath">orriginal path of the URI</param>
		public void AddUri(string path, string title, string oldpath)
		{
			if (uris_ == null) 
			{
				uris_ = new ArrayList() ;
			}
			uris_.Add(new MagicFolderUri(path, title, oldpath)) ;
		}
		/// <summary>
		/// Returns a arraylist of string, each string is
		/// a combination of the account email, firstname, lastname,
		/// and userID
		/// </summary>
		/// <returns></returns>
		public static ArrayList getAccountList()
		{
			// The local variable hides the static field, so this static method uses the string
			// from the shared helper rather than any string set through the constructor.
			string connectionString ;
			try 
			{
				// Any exception from the helper returns null before a connection is attempted.
				connectionString = Ralvavan.SQL.ConnectionString.getString(Ralvavan.SQL.sqlTypes.vistaDB) ;
			}
			catch 
			{
				return null ;
			}
			// An empty string only triggers a message box; execution still continues to the
			// connection code below.
			if (connectionString == null || connectionString == "") 
			{
				MessageBox.Show("Failed to connect to database engine type: '" + "VistaDB" +
					"'. Please try a different database engine type.") ;
			}

			ArrayList alist = new ArrayList() ;

			bool ok = true ;
			using (VistaDBConnection connection = new VistaDBConnection(connectionString))
			{
				if (connection == null) 
				{
					return null;
				}

				int j;

				VistaDBCommand  cmd = connection.CreateCommand();
				// Rows with UserID 0 are left out of the list.
				string aQuery = "SELECT UserID, Email, FirstName, LastName FROM UserTable WHERE NOT (UserID=0)";
				try 
				{

					for (j = 0; j <10; j++) 
					{
						if (connection.State == ConnectionState.Closed)
						{
							connection.Open();
						}	
						else if ((connection.State == ConnectionState.Open)
							|| (connection.State == ConnectionState.Connecting))
						{
							break ;
						}

						System.Threading.Thread.Sleep(200);
					}

					cmd.CommandText = aQuery ;
					using (VistaDBDataReader reader = cmd.ExecuteReader())
					{
						try 
						{
							while (reader.Read())
							{
								// Formats each account as Email, two spaces, then "(ID", the
								// UserID, a colon, FirstName, a space, LastName and ")"; for
								// example Email x, UserID 7 and names A and B give "x  (ID7: A
								// B)".
								string aAccount = reader["Email"].ToString() + 
									"  (ID" + 
									reader["UserID"].ToString() +
									": " + 
									reader["FirstName"].ToString() +
									" " +
									reader["LastName"].ToString() +
									")" ;
								alist.Add(aAccount) ;
							}
						}
						catch (Exception lee)
						{
							string s = lee.Message ;
							// A read error discards the whole list, and the method returns null.
							ok = false ;
						}
					}
				}
				catch (Exception e)
				{
					ok = false ;
					MessageBox.Show(e.Message
						+ 	"Error: #VindoewsImport-080311");
				}
				finally 
				{
					// Closes the connection and disposes the command on both success and failure.
					if (connection != null) 
					{
						if (connection.State != ConnectionState.Closed) { connection.Close(); }
						if (cmd != null) { cmd.Dispose() ; }
					}
				}
			}
			if (ok) { return alist ; }
			else { return null ; }
		}
	
	}
}
