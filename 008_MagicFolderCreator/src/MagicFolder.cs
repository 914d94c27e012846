/*
 * Links topics, files, folders and web pages in a SQL Server database through GlobalID rows joined
 * by Network rows, each Network row running from one GlobalID to another. A MagicFolder gathers
 * topics with addTopic and URIs with the AddUri overloads. Save then finds or creates the folder's
 * own GlobalID row for exactly that topic set and keeps its number in id_, which SaveUriToDatabase
 * and DeleteUriFromDatabase_NOTWORKING_YET use as the source of their links. The URI methods walk
 * uris_ in insertion order with one transaction per URI, resolving the row in FileTable,
 * FolderTable or WebPage, then its GlobalID, then its links. The search methods and getAccountList
 * read rows back into ArrayLists and signal failure with a null result, and every database method
 * except getAccountList reads the static connectionString.
 */
namespace MagicFolderCreator
{
    using Ralvavan.SQL;

    using System;
    using System.Collections;
    using System.ComponentModel;
    using System.Data;
    using System.Data.SqlClient;
    using System.IO;
    using System.Text;
    using System.Threading;
    using System.Windows.Forms;

    /// <summary>
    /// Holds one folder's topic set, its database ID and a queue of URIs waiting to be written. An
    /// instance is filled through addTopic and AddUri before Save or the URI methods run, and
    /// nothing in the class ever clears topics_ or uris_, so a second call works on everything
    /// queued so far.
    /// </summary>
    public class MagicFolder
    {
        /// <summary>
        /// Null until Save finds or creates the folder row. Save sets it back to null on any caught
        /// failure, so a caller can test it after Save to learn whether the folder row exists.
        /// </summary>
        public string ID
        {
            get
            {
                return this.id_;
            }
        }

        /// <summary>
        /// Type code written to GlobalID.Type for the folder's own row when Save inserts one. The
        /// lookup in Save filters on Topic.DBType instead, a member of Topic, not on this constant.
        /// </summary>
        public const string DBType = "4";

        /// <summary>
        /// Type codes like this one are compared with MagicFolderUri.Type in every switch below and
        /// stored as GlobalID.Type for the URI's row. RenameUriToDatabase also writes the literal 6
        /// into its queries, which matches this value.
        /// </summary>
        public const string FileType = "6";

        /// <summary>
        /// Selects the WebPage table, whose columns are URL and TITLE rather than Path and
        /// Description. RenameUriToDatabase runs no update batch for this type.
        /// </summary>
        public const string WebType = "7";

        /// <summary>
        /// Selects FolderTable; in RenameUriToDatabase this type also makes every stored file below
        /// the old folder path move with the folder.
        /// </summary>
        public const string FolderType = "20";

        /// <summary>
        /// Static, so one value is shared by every instance, and the one-argument constructor
        /// overwrites it for all of them. Every database method except getAccountList returns
        /// early, with false or null where it returns a value, while this is null or empty.
        /// </summary>
        public static string connectionString = "";

        /// <summary>
        /// Keyed by Topic.Value. Created by the first addTopic call, so it stays null until a topic
        /// is added and is never empty once it exists.
        /// </summary>
        private TopicDictionary topics_;

        private string id_;

        /// <summary>
        /// MagicFolderUri entries in the order AddUri received them. Each URI method walks them in
        /// that order and returns false at once while the list is null.
        /// </summary>
        private ArrayList uris_;

        /// <summary>
        /// Sets the shared static connection string, so an instance made later with the
        /// parameterless constructor uses the same database.
        /// </summary>
        public MagicFolder(string connectionString_)
        {
            MagicFolder.connectionString = connectionString_;
        }

        /// <summary>
        /// Leaves connectionString as whatever was set last; if nothing was ever set, every
        /// database method returns before connecting.
        /// </summary>
        public MagicFolder()
        {
        }

        /// <summary>
        /// Wraps the text in a Topic and stores it under the Topic's Value. The topic reaches the
        /// database only when Save hands it the shared command.
        /// </summary>
        public void addTopic(string strTopic)
        {
            if (this.topics_ == null)
            {
                this.topics_ = new TopicDictionary();
            }

            Topic t = new Topic(strTopic);
            this.topics_.Add(t.Value, t);
        }

        /// <summary>
        /// Resolves the folder's GlobalID for the current topic set inside one transaction: it
        /// saves each topic, looks for a folder already linked to those topics and to no other row
        /// of the topic type, and only if none is found inserts a new folder row with its links.
        /// The result lands in id_; errors are written to DBConnection.dbLog rather than thrown.
        /// </summary>
        public void Save()
        {
            // Only seeds the command; the lookup text is assigned before the command's own
            // ExecuteScalar further down.
            string SQL1 = "SELECT 1";
            object obj = null;
            
            // Without a connection string Save returns at once and id_ keeps whatever value it
            // had.
            if (MagicFolder.connectionString == "" || MagicFolder.connectionString == null)
            {
                return;
            }

            // The using block disposes the connection on every way out, including early returns
            // and the exception path, in addition to the explicit Close calls in the finally
            // blocks.
            using (SqlConnection cnn = new SqlConnection(MagicFolder.connectionString))
            {
                if (cnn == null)
                {
                    return;
                }

                try
                {
                    int i;
                    // Up to ten passes: a Closed connection is opened and an Open or Connecting
                    // one ends the loop. After a successful Open the 200 ms pause runs once and
                    // the second pass breaks; a failing Open throws straight to the catch below
                    // rather than trying again.
                    for (i = 0; i < 10; i++)
                    {
                        if (cnn.State == System.Data.ConnectionState.Closed)
                        {
                            cnn.Open();
                        }
                        else if (cnn.State == System.Data.ConnectionState.Open || cnn.State == System.Data.ConnectionState.Connecting)
                        {
                            break;
                        }

                        Thread.Sleep(200);
                    }

                    SqlCommand cmd = new SqlCommand(SQL1, cnn);
                    // The transaction is attached to the one command used for everything that
                    // follows, so whatever each Topic.Save executes through this command, the
                    // lookup and the inserts all commit or roll back together.
                    SqlTransaction tr = cnn.BeginTransaction();
                    cmd.Transaction = tr;

                    // Each topic is saved through the shared command before the next loop reads
                    // its ID for the lookup.
                    foreach (string s in this.topics_.Keys)
                    {
                        this.topics_[s].Save(cmd);
                    }

                    // Builds "(@pTopic0, @pTopic1, ...)" with one parameter per topic, so the IDs
                    // travel as values and are never spliced into the SQL text. For topics with
                    // IDs 12 and 15 the list reads "(@pTopic0, @pTopic1)" with @pTopic0 = 12 and
                    // @pTopic1 = 15.
                    StringBuilder topicList = new StringBuilder("(");
                    int topicIndex = 0;
                    foreach (string s in this.topics_.Keys)
                    {
                        string topicParam = "@pTopic" + topicIndex;
                        // Convert.ToInt32 throws on an ID that is not a number; the outer catch
                        // turns that into a null id_ and a log entry.
                        cmd.Parameters.AddWithValue(topicParam, Convert.ToInt32(this.topics_[s].ID));
                        if (topicIndex > 0)
                        {
                            topicList.Append(", ");
                        }

                        topicList.Append(topicParam);
                        topicIndex++;
                    }

                    topicList.Append(")");

                    // Every fragment starts with a tab because the pieces are appended with no
                    // other separator; dropping a leading tab would fuse two words of SQL
                    // together. Topic.DBType is formatted into the text, while the topic IDs stay
                    // parameters.
                    StringBuilder sb = new StringBuilder();

                    sb.Append("\tSELECT\tFromGlobalID");
                    sb.Append("\tFROM\tdbo.Network INNER JOIN dbo.GlobalID ON Network.ToGlobalID=GlobalID.GlobalID");
                    sb.Append("\tWHERE FromGlobalID IN");
                    sb.Append("\t(");
                    sb.Append("\t\tSELECT\tFromGlobalID");
                    sb.Append("\t\tFROM\tdbo.Network INNER JOIN dbo.GlobalID ON Network.ToGlobalID=GlobalID.GlobalID");
                    // The inner query keeps folders that have a link to each of the N listed
                    // topics: it counts their links into the list and requires the count to equal
                    // the number of topics.
                    sb.AppendFormat("\t\tWHERE\tToGlobalID IN {0} AND GlobalID.Type={1}", topicList.ToString(), Topic.DBType);
                    sb.AppendFormat("\t\tGROUP BY FromGlobalID having count(FromGlobalID)={0}", this.topics_.Count);
                    sb.Append("\t)");
                    sb.AppendFormat("\tAND GlobalID.TYPE={0}", Topic.DBType);
                    // The outer query then counts all links from each candidate to rows of the
                    // topic type and again requires N. With topics A and B, a folder linked to A
                    // and B passes both counts; one linked to A, B and C passes the inner count of
                    // 2 but fails the outer count of 3; one linked to A alone fails the inner
                    // count.
                    sb.AppendFormat("\tGROUP BY FromGlobalID having count(FromGlobalID) ={0}", this.topics_.Count);
                    cmd.CommandText = sb.ToString();

                    // ExecuteScalar returns the first column of the first row, so with several
                    // matching folders the first one returned wins, and it returns null when
                    // nothing matches, which sends control to the insert branch.
                    obj = cmd.ExecuteScalar();

                    // Removes the topic parameters by name, leaving the command's collection
                    // holding only what the following statements add.
                    for (int k = 0; k < topicIndex; k++)
                    {
                        cmd.Parameters.RemoveAt("@pTopic" + k);
                    }

                    if (obj != null)
                    {
                        // A folder already tied to exactly this topic set is reused; nothing is
                        // inserted and its links are left as they are.
                        this.id_ = obj.ToString();
                    }
                    else
                    {
                        // The INSERT and SELECT SCOPE_IDENTITY() run as one batch so the identity
                        // returned is the one this insert created in the same scope. Only Type and
                        // LastAccess are written, so the folder row has no LocalID.
                        cmd.CommandText = "INSERT INTO GlobalID(Type, LastAccess) VALUES(@pType, GETDATE()) SELECT SCOPE_IDENTITY()";
                        var p = cmd.Parameters.Add("@pType", SqlDbType.TinyInt);
                        p.Direction = ParameterDirection.Input;
                        p.Value = DBType;
                        
                        obj = cmd.ExecuteScalar();

                        if (obj != null)
                        {
                            this.id_ = obj.ToString();
                            // IF NOT EXISTS keeps each From and To pair at most once, which the
                            // HAVING counts in the lookup depend on when this folder is searched
                            // for later.
                            cmd.CommandText = "\tIF NOT EXISTS(SELECT 1 FROM Network WHERE FromGlobalID=@pFromglobalID AND ToGlobalID=@pToGlobalID)" + "\tBEGIN" + "\t\tINSERT INTO Network(FromGlobalID, ToGlobalID) VALUES (@pFromGlobalID, @pToglobalID)" + "\tEND";
                            p = cmd.Parameters.Add("@pFromGlobalID", SqlDbType.BigInt);
                            p.Direction = ParameterDirection.Input;
                            p = cmd.Parameters.Add("@pToGlobalID", SqlDbType.BigInt);
                            p.Direction = ParameterDirection.Input;

                            // Links run from the new folder to each topic: FromGlobalID is the
                            // folder, ToGlobalID the topic's ID. The same two parameters are given
                            // new values on every pass instead of being added again.
                            foreach (string s in this.topics_.Keys)
                            {
                                cmd.Parameters["@pFromGlobalID"].Value = Convert.ToInt32(this.id_);
                                cmd.Parameters["@pToGlobalID"].Value = Convert.ToInt32(this.topics_[s].ID);
                                
                                cmd.ExecuteNonQuery();
                            }

                            // A last link has the folder's ID on both ends, joining the folder to
                            // itself.
                            cmd.Parameters["@pFromGlobalID"].Value = Convert.ToInt32(this.id_);
                            cmd.Parameters["@pToGlobalID"].Value = Convert.ToInt32(this.id_);
                            
                            cmd.ExecuteNonQuery();
                            // All parameters are removed once the batch is done, leaving the
                            // command empty for the commit stage.
                            cmd.Parameters.Clear();
                        }
                    }

                    // Commit is the final step. If it throws, id_ is cleared so no ID from a
                    // rolled-back transaction is reported, a failing rollback is only logged, and
                    // the nested finally closes the connection and disposes the command.
                    try
                    {
                        tr.Commit();
                    }

                    catch
                    {
                        this.id_ = null;
                        try
                        {
                            tr.Rollback();
                        }

                        catch (SqlException rllbckExc)
                        {
                            if (DBConnection.dbLog != null)
                            {
                                DBConnection.dbLog.Write("MagicFolder.Save()\t: RollBack operation failed");
                                DBConnection.dbLog.Write("MagicFolder.Save()\t:" + rllbckExc.Message);
                            }
                        }

                        finally
                        {
                            if (cnn != null)
                            {
                                if (cnn.State != System.Data.ConnectionState.Closed)
                                {
                                    cnn.Close();
                                }
                            }

                            if (cmd != null)
                            {
                                cmd.Dispose();
                            }
                        }
                    }
                }

                catch (Exception DBExc)
                {
                    // Every failure from opening the connection to the last insert lands here: id_
                    // becomes null and the message goes to dbLog when one is set, and nothing is
                    // rethrown. If addTopic was never called, topics_ is null and the first topic
                    // loop throws, which also ends here.
                    this.id_ = null;
                    if (DBConnection.dbLog != null)
                    {
                        DBConnection.dbLog.Write("MagicFolder.Save()\t:" + DBExc.Message);
                    }
                }

                finally
                {
                    if (cnn != null)
                    {
                        if (cnn.State != System.Data.ConnectionState.Closed)
                        {
                            cnn.Close();
                        }
                    }

                    // id_ is null here after a caught failure, after a failed commit and when
                    // the lookup and the insert each returned nothing.
                    if (this.id_ == null)
                    {
                        if (DBConnection.dbLog != null)
                        {
                            DBConnection.dbLog.Write("Magic Folder " + this.id_ + "failed to create.");
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Writes each queued URI that has a Path under this folder: it finds or inserts the URI's
        /// table row, finds or inserts its GlobalID row, links the folder's id_ to it and refreshes
        /// the folder's LastAccess. Every URI gets its own transaction, so one failure rolls back
        /// only that URI. The return value is the outcome of the last URI attempted, or false when
        /// none was.
        /// </summary>
        public bool SaveUriToDatabase()
        {
            bool retval = false;
            if (this.uris_ == null)
            {
                return false;
            }

            // Returns the stored LocalID when the path is already in FileTable, otherwise inserts
            // the row and returns SCOPE_IDENTITY(), so either branch yields exactly one scalar.
            // The insert takes its Description from the URI's title.
            StringBuilder SQLInsertFileURI = new StringBuilder();

            SQLInsertFileURI.Append("\tIF EXISTS(SELECT 1 FROM FileTable WHERE Path=@pPath)");
            SQLInsertFileURI.Append("\tBEGIN\t");
            SQLInsertFileURI.Append("\t\tSelect Top 1 LocalID FROM FileTable\tWHERE Path=@pPath");
            SQLInsertFileURI.Append("\tEND");
            SQLInsertFileURI.Append("\tELSE");
            SQLInsertFileURI.Append("\tBEGIN");
            SQLInsertFileURI.Append("\t\tINSERT INTO FileTable(Path, Description, LastAccess) VALUES (@pPath, @pdescription, GETDATE()) select SCOPE_IDENTITY()");
            SQLInsertFileURI.Append("\tEND");

            // Same find-or-insert pattern against FolderTable, returning the folder row's LocalID.
            StringBuilder SQLInsertFolderURI = new StringBuilder();

            SQLInsertFolderURI.Append("\tIF EXISTS(SELECT 1 FROM FolderTable WHERE Path=@pPath)");
            SQLInsertFolderURI.Append("\tBEGIN\t");
            SQLInsertFolderURI.Append("\t\tSelect Top 1 LocalID FROM FolderTable WHERE Path=@pPath");
            SQLInsertFolderURI.Append("\tEND");
            SQLInsertFolderURI.Append("\tELSE");
            SQLInsertFolderURI.Append("\tBEGIN");
            SQLInsertFolderURI.Append("\t\tINSERT INTO FolderTable(Path, Description, LastAccess) VALUES (@pPath, @pdescription, GETDATE()) select SCOPE_IDENTITY()");
            SQLInsertFolderURI.Append("\tEND");

            // Same pattern for web pages, matching on URL and writing the title into the TITLE
            // column.
            StringBuilder SQLInsertWebURI = new StringBuilder();

            SQLInsertWebURI.Append("\tIF EXISTS(SELECT 1 FROM WebPage WHERE URL=@pPath)");
            SQLInsertWebURI.Append("\tBEGIN\t");
            SQLInsertWebURI.Append("\t\tSelect Top 1 LocalID FROM WebPage\tWHERE URL=@pPath");
            SQLInsertWebURI.Append("\tEND");
            SQLInsertWebURI.Append("\tELSE");
            SQLInsertWebURI.Append("\tBEGIN");
            SQLInsertWebURI.Append("\t\tINSERT INTO WebPage(URL, TITLE, LastAccess) VALUES (@pPath, @pdescription, GETDATE()) select SCOPE_IDENTITY()");
            SQLInsertWebURI.Append("\tEND");

            // Finds or creates the GlobalID row for a (LocalID, Type) pair. The Type keeps a file,
            // a folder and a web page that share a LocalID number apart, since each table numbers
            // its rows on its own.
            StringBuilder SQLInsertGlobalID = new StringBuilder();

            SQLInsertGlobalID.Append("\tIF EXISTS(SELECT 1 FROM GlobalID WHERE LocalID=@pLocalID AND Type=@pType)");
            SQLInsertGlobalID.Append("\tBEGIN\t");
            SQLInsertGlobalID.Append("\t\tSelect Top 1 GlobalID FROM GlobalID WHERE LocalID=@pLocalID AND Type=@pType");
            SQLInsertGlobalID.Append("\tEND");
            SQLInsertGlobalID.Append("\tELSE");
            SQLInsertGlobalID.Append("\tBEGIN");
            SQLInsertGlobalID.Append("\t\tINSERT INTO GlobalID(LocalID, Type, LastAccess) VALUES (@pLocalID, @pType, GETDATE()) select SCOPE_IDENTITY()");
            SQLInsertGlobalID.Append("\tEND");

            // IF NOT EXISTS means saving the same URI into the same folder twice still leaves a
            // single link.
            StringBuilder SQLInsertNetwork = new StringBuilder();
            SQLInsertNetwork.Append("\tIF NOT EXISTS(SELECT 1 FROM Network WHERE FromGlobalID=@pFromGlobalID AND  ToGlobalID=@pToglobalID)");
            SQLInsertNetwork.Append("\tBEGIN");
            SQLInsertNetwork.Append("\t\tINSERT INTO Network(FromGlobalID, ToGlobalID) VALUES (@pFromGlobalID, @pToglobalID)");
            SQLInsertNetwork.Append("\tEND");

            // Touches LastAccess on the folder's own GlobalID row each time a URI is saved into
            // it; with no such row the batch does nothing.
            StringBuilder SQLUpdateGlobalID = new StringBuilder();

            SQLUpdateGlobalID.Append("\tIF EXISTS(SELECT 1 FROM GlobalID WHERE GlobalID=@pFromGlobalID)");
            SQLUpdateGlobalID.Append("    BEGIN");
            SQLUpdateGlobalID.Append("        UPDATE GlobalID");
            SQLUpdateGlobalID.Append("            SET LastAccess=GETDATE()");
            SQLUpdateGlobalID.Append("        WHERE GlobalID=@pFromGlobalID");
            SQLUpdateGlobalID.Append("    END");
            if (MagicFolder.connectionString == "" || MagicFolder.connectionString == null)
            {
                return false;
            }

            int localID, globalID;
            using (SqlConnection cnn = new SqlConnection(MagicFolder.connectionString))
            {
                if (cnn == null)
                {
                    return false;
                }

                try
                {
                    int i;
                    // Same opening loop as in Save, but pausing 1000 ms per pass.
                    for (i = 0; i < 10; i++)
                    {
                        if (cnn.State == System.Data.ConnectionState.Closed)
                        {
                            cnn.Open();
                        }
                        else if (cnn.State == System.Data.ConnectionState.Open || cnn.State == System.Data.ConnectionState.Connecting)
                        {
                            break;
                        }

                        Thread.Sleep(1000);
                    }

                    SqlCommand cmd = cnn.CreateCommand();
                    cmd.Connection = cnn;

                    // All six parameters are declared once and reused for every statement and
                    // every URI. Each step below gives all of them a value, because the whole
                    // collection goes out with every execute and a parameter whose Value is null
                    // counts as not supplied.
                    SqlParameter p = cmd.Parameters.Add("@pPath", SqlDbType.NVarChar, 1000);
                    p.Direction = ParameterDirection.Input;
                    p = cmd.Parameters.Add("@pDescription", SqlDbType.NVarChar, 1000);
                    p.Direction = ParameterDirection.Input;
                    p = cmd.Parameters.Add("@pType", SqlDbType.TinyInt);
                    p.Direction = ParameterDirection.Input;
                    p = cmd.Parameters.Add("@pLocalID", SqlDbType.BigInt);
                    p.Direction = ParameterDirection.Input;
                    p = cmd.Parameters.Add("@pFromGlobalID", SqlDbType.BigInt);
                    p.Direction = ParameterDirection.Input;
                    p = cmd.Parameters.Add("@pToGlobalID", SqlDbType.BigInt);
                    p.Direction = ParameterDirection.InputOutput;

                    // Each pass handles one URI from start to end: table row, then GlobalID, then
                    // link, then LastAccess, each step needing the ID the step before returned.
                    foreach (MagicFolderUri mfUri in this.uris_)
                    {
                        // URIs without a Path are skipped before any transaction opens and leave
                        // retval as it was.
                        if (mfUri.Path != null)
                        {
                            // One transaction per URI: a failure rolls back only this URI's rows
                            // and the loop moves on to the next.
                            SqlTransaction tr = cnn.BeginTransaction();
                            cmd.Transaction = tr;
                            try
                            {
                                // The switch picks the statement by URI type; a type outside the
                                // three constants assigns nothing here, so CommandText keeps its
                                // earlier value.
                                switch (mfUri.Type)
                                {
                                    case FileType:
                                        cmd.CommandText = SQLInsertFileURI.ToString();
                                        break;
                                    case FolderType:
                                        cmd.CommandText = SQLInsertFolderURI.ToString();
                                        break;
                                    case WebType:
                                        cmd.CommandText = SQLInsertWebURI.ToString();
                                        break;
                                }

                                cmd.Parameters["@pPath"].Value = mfUri.Path;
                                cmd.Parameters["@pDescription"].Value = mfUri.Title;
                                cmd.Parameters["@pType"].Value = Convert.ToInt32(mfUri.Type);
                                cmd.Parameters["@pLocalID"].Value = 0;
                                cmd.Parameters["@pFromGlobalID"].Value = 0;
                                cmd.Parameters["@pToGlobalID"].Value = 0;

                                // localID is the stored or newly inserted row's ID; a null result
                                // becomes 0, and the GlobalID step then uses that 0 as its
                                // LocalID.
                                object obj = cmd.ExecuteScalar();

                                if (obj != null)
                                {
                                    localID = Convert.ToInt32(obj.ToString());
                                }
                                else
                                {
                                    localID = 0;
                                }

                                cmd.CommandText = SQLInsertGlobalID.ToString();

                                cmd.Parameters["@pLocalID"].Value = localID;
                                cmd.Parameters["@pType"].Value = Convert.ToInt32(mfUri.Type);
                                cmd.Parameters["@pPath"].Value = mfUri.Path;
                                cmd.Parameters["@pDescription"].Value = mfUri.Title;
                                cmd.Parameters["@pFromGlobalID"].Value = 0;
                                cmd.Parameters["@pToGlobalID"].Value = 0;

                                // globalID is the URI's own GlobalID, either found or just
                                // created; a null result becomes 0.
                                obj = cmd.ExecuteScalar();
                                if (obj != null)
                                {
                                    globalID = Convert.ToInt32(obj.ToString());
                                }
                                else
                                {
                                    globalID = 0;
                                }

                                cmd.CommandText = SQLInsertNetwork.ToString();
                                // FromGlobalID is this folder, so Save must have set id_ first;
                                // Convert.ToInt32 turns a null id_ into 0.
                                cmd.Parameters["@pFromGlobalID"].Value = Convert.ToInt32(this.id_);
                                cmd.Parameters["@pToGlobalID"].Value = globalID;
                                // Parameters the link statement does not use are reset so that
                                // every one still carries a value.
                                cmd.Parameters["@pPath"].Value = string.Empty;
                                cmd.Parameters["@pDescription"].Value = string.Empty;
                                cmd.Parameters["@pType"].Value = 0;
                                cmd.Parameters["@pLocalID"].Value = 0;
                                cmd.ExecuteNonQuery();

                                cmd.CommandText = SQLUpdateGlobalID.ToString();
                                cmd.Parameters["@pFromGlobalID"].Value = Convert.ToInt32(this.id_);
                                cmd.ExecuteNonQuery();
                                // Commit and retval = true come only after every step for this URI
                                // succeeded.
                                tr.Commit();
                                retval = true;
                            }

                            catch (Exception e)
                            {
                                // A failure on this URI sets retval to false, logs the path when a
                                // log exists, and rolls back; the loop then carries on with the
                                // next URI.
                                retval = false;
                                if (DBConnection.dbLog != null)
                                {
                                    DBConnection.dbLog.Write("MagicFolder.SaveUriToDatabase():\t" + e.Message);
                                    DBConnection.dbLog.Write("Failed To Save " + mfUri.Path);
                                }

                                try
                                {
                                    tr.Rollback();
                                }

                                catch (SqlException er)
                                {
                                    retval = false;
                                    if (DBConnection.dbLog != null)
                                    {
                                        DBConnection.dbLog.Write("MagicFolder.SaveUriToDatabase():\t" + er.Message);
                                        DBConnection.dbLog.Write("Failed To roll back database changes.");
                                    }
                                }
                            }

                            finally
                            {
                                if (cmd != null)
                                {
                                    cmd.Dispose();
                                }
                            }
                        }
                    }
                }

                catch (Exception DBExc)
                {
                    // Failures outside the per-URI handling, such as opening the connection, are
                    // shown in a message box instead of the log, and the method returns false.
                    retval = false;
                    MessageBox.Show(DBExc.Message + "Failed to load files to Magic Folder.");
                }

                finally
                {
                    if (cnn != null)
                    {
                        if (cnn.State != System.Data.ConnectionState.Closed)
                        {
                            cnn.Close();
                        }
                    }
                }
            }

            if (retval == true)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Removes each queued URI from the database: its table row, its GlobalID row and every
        /// Network link pointing at it. It does not use id_, so links from any folder to the URI
        /// are deleted, not only this folder's. Each URI runs in its own transaction and the result
        /// is the outcome of the last URI that committed or failed.
        /// </summary>
        public bool WipeUriFromDatabase()
        {
            bool retval = false;
            if (this.uris_ == null)
            {
                return false;
            }

            // Each lookup returns the stored LocalID or, when the path is absent, a single 0, so
            // ExecuteScalar yields a row either way.
            StringBuilder SQLSelectFileLocalID = new StringBuilder();

            SQLSelectFileLocalID.Append("\tIF EXISTS(SELECT 1 FROM FileTable WHERE Path=@pPath)");
            SQLSelectFileLocalID.Append("\tBEGIN\t");
            SQLSelectFileLocalID.Append("\t\tSelect Top 1 LocalID FROM FileTable\tWHERE Path=@pPath");
            SQLSelectFileLocalID.Append("\tEND");
            SQLSelectFileLocalID.Append("\tELSE");
            SQLSelectFileLocalID.Append("\tBEGIN");
            SQLSelectFileLocalID.Append("\t\tSelect 0");
            SQLSelectFileLocalID.Append("\tEND");

            StringBuilder SQLSelectFolderLocalID = new StringBuilder();

            SQLSelectFolderLocalID.Append("\tIF EXISTS(SELECT 1 FROM FolderTable WHERE Path=@pPath)");
            SQLSelectFolderLocalID.Append("\tBEGIN\t");
            SQLSelectFolderLocalID.Append("\t\tSelect Top 1 LocalID FROM FolderTable\tWHERE Path=@pPath");
            SQLSelectFolderLocalID.Append("\tEND");
            SQLSelectFolderLocalID.Append("\tELSE");
            SQLSelectFolderLocalID.Append("\tBEGIN");
            SQLSelectFolderLocalID.Append("\t\tSelect 0");
            SQLSelectFolderLocalID.Append("\tEND");

            StringBuilder SQLSelectWebLocalID = new StringBuilder();

            SQLSelectWebLocalID.Append("\tIF EXISTS(Select Top 1 LocalID FROM WebPage\tWHERE URL=@pPath)");
            SQLSelectWebLocalID.Append("\tBEGIN\t");
            SQLSelectWebLocalID.Append("\t\tSelect Top 1 LocalID FROM WebPage\tWHERE URL=@pPath");
            SQLSelectWebLocalID.Append("\tEND");
            SQLSelectWebLocalID.Append("\tELSE");
            SQLSelectWebLocalID.Append("\tBEGIN");
            SQLSelectWebLocalID.Append("\t\tSelect 0");
            SQLSelectWebLocalID.Append("\tEND");

            // Same pattern for the GlobalID of a (LocalID, Type) pair, returning 0 when no such
            // row exists.
            StringBuilder SQLSelectGlobalID = new StringBuilder();

            SQLSelectGlobalID.Append("\tIF EXISTS(Select Top 1 GlobalID FROM GlobalID WHERE LocalID=@pLocalID AND Type=@pType)");
            SQLSelectGlobalID.Append("\tBEGIN\t");
            SQLSelectGlobalID.Append("\t\tSelect Top 1 GlobalID FROM GlobalID WHERE LocalID=@pLocalID AND Type=@pType");
            SQLSelectGlobalID.Append("\tEND");
            SQLSelectGlobalID.Append("\tELSE");
            SQLSelectGlobalID.Append("\tBEGIN");
            SQLSelectGlobalID.Append("\t\tSelect 0");
            SQLSelectGlobalID.Append("\tEND");

            // Matches on ToGlobalID alone, so the links to this URI from every folder are removed.
            StringBuilder SQLDeleteNetwork = new StringBuilder();
            SQLDeleteNetwork.Append("\tDELETE FROM Network WHERE ToGlobalID=@pToGlobalID");

            // Removes the GlobalID row by the same (LocalID, Type) key the lookup used.
            StringBuilder SQLDeleteGlobalID = new StringBuilder();
            SQLDeleteGlobalID.Append("\tDELETE FROM GlobalID WHERE LocalID=@pLocalID AND Type=@pType");

            StringBuilder SQLDeleteFileURI = new StringBuilder();
            SQLDeleteFileURI.Append("\tDELETE FROM FileTable\tWHERE Path=@pPath");

            StringBuilder SQLDeleteFolderURI = new StringBuilder();
            SQLDeleteFolderURI.Append("\tDELETE FROM FolderTable\tWHERE Path=@pPath");

            StringBuilder SQLDeleteWebPage = new StringBuilder();
            SQLDeleteWebPage.Append("\tDELETE FROM WebPage\tWHERE URL=@pPath");

            // Checked after the SQL text is built; an unset connection string still returns false
            // before any connection is made.
            if (MagicFolder.connectionString == "" || MagicFolder.connectionString == null)
            {
                return false;
            }

            int localID, globalID;
            using (SqlConnection cnn = new SqlConnection(MagicFolder.connectionString))
            {
                if (cnn == null)
                {
                    return false;
                }

                try
                {
                    int i;
                    for (i = 0; i < 10; i++)
                    {
                        if (cnn.State == System.Data.ConnectionState.Closed)
                        {
                            cnn.Open();
                        }
                        else if (cnn.State == System.Data.ConnectionState.Open || cnn.State == System.Data.ConnectionState.Connecting)
                        {
                            break;
                        }

                        Thread.Sleep(200);
                    }

                    SqlCommand cmd = cnn.CreateCommand();
                    cmd.Connection = cnn;

                    SqlParameter p = cmd.Parameters.Add("@pPath", SqlDbType.NVarChar, 1000);
                    p.Direction = ParameterDirection.Input;
                    p = cmd.Parameters.Add("@pDescription", SqlDbType.NVarChar, 1000);
                    p.Direction = ParameterDirection.Input;
                    p = cmd.Parameters.Add("@pType", SqlDbType.TinyInt);
                    p.Direction = ParameterDirection.Input;
                    p = cmd.Parameters.Add("@pLocalID", SqlDbType.BigInt);
                    p.Direction = ParameterDirection.Input;
                    p = cmd.Parameters.Add("@pFromGlobalID", SqlDbType.BigInt);
                    p.Direction = ParameterDirection.Input;
                    p = cmd.Parameters.Add("@pToGlobalID", SqlDbType.BigInt);
                    p.Direction = ParameterDirection.InputOutput;

                    foreach (MagicFolderUri mfUri in this.uris_)
                    {
                        // A transaction per URI, as in SaveUriToDatabase; the two lookups and all
                        // three deletes commit together or not at all.
                        SqlTransaction tr = cnn.BeginTransaction();
                        cmd.Transaction = tr;
                        try
                        {
                            switch (mfUri.Type)
                            {
                                case FileType:
                                    cmd.CommandText = SQLSelectFileLocalID.ToString();
                                    break;
                                case FolderType:
                                    cmd.CommandText = SQLSelectFolderLocalID.ToString();
                                    break;
                                case WebType:
                                    cmd.CommandText = SQLSelectWebLocalID.ToString();
                                    break;
                            }

                            cmd.Parameters["@pPath"].Value = mfUri.Path;
                            cmd.Parameters["@pDescription"].Value = mfUri.Title;
                            cmd.Parameters["@pType"].Value = Convert.ToInt32(mfUri.Type);
                            cmd.Parameters["@pLocalID"].Value = 0;
                            cmd.Parameters["@pFromGlobalID"].Value = 0;
                            cmd.Parameters["@pToGlobalID"].Value = 0;

                            string lID = null;
                            object obj = cmd.ExecuteScalar();
                            if (obj != null)
                            {
                                lID = obj.ToString();
                            }

                            // continue is reached only when the scalar comes back null. The
                            // transaction opened for this URI is then rolled back first.
                            if (lID == null)
                            {
                                tr.Rollback();
                                continue;
                            }

                            // A path missing from its table gives localID 0, the GlobalID lookup
                            // then searches for LocalID 0, and the deletes below run with the
                            // values that produces rather than skipping the URI.
                            localID = Convert.ToInt32(lID);

                            cmd.CommandText = SQLSelectGlobalID.ToString();

                            cmd.Parameters["@pLocalID"].Value = localID;
                            cmd.Parameters["@pType"].Value = Convert.ToInt32(mfUri.Type);
                            cmd.Parameters["@pPath"].Value = mfUri.Path;
                            cmd.Parameters["@pDescription"].Value = mfUri.Title;
                            cmd.Parameters["@pFromGlobalID"].Value = 0;
                            cmd.Parameters["@pToGlobalID"].Value = 0;

                            lID = null;
                            obj = cmd.ExecuteScalar();
                            if (obj != null)
                            {
                                lID = obj.ToString();
                            }

                            if (lID == null)
                            {
                                tr.Rollback();
                                continue;
                            }

                            globalID = Convert.ToInt32(lID);

                            // Links go first, then the GlobalID row, then the path row, so within
                            // the transaction no Network row is left pointing at a GlobalID that
                            // has been deleted.
                            cmd.CommandText = SQLDeleteNetwork.ToString();
                            cmd.Parameters["@pFromGlobalID"].Value = 0;
                            cmd.Parameters["@pToGlobalID"].Value = globalID;
                            cmd.Parameters["@pPath"].Value = string.Empty;
                            cmd.Parameters["@pDescription"].Value = string.Empty;
                            cmd.Parameters["@pType"].Value = 0;
                            cmd.Parameters["@pLocalID"].Value = 0;
                            cmd.ExecuteNonQuery();

                            // Only @pType and @pLocalID get new values here; the rest keep what
                            // the link delete set.
                            cmd.CommandText = SQLDeleteGlobalID.ToString();
                            cmd.Parameters["@pType"].Value = Convert.ToInt32(mfUri.Type);
                            cmd.Parameters["@pLocalID"].Value = localID;
                            cmd.ExecuteNonQuery();

                            switch (mfUri.Type)
                            {
                                case FileType:
                                    cmd.CommandText = SQLDeleteFileURI.ToString();
                                    break;
                                case FolderType:
                                    cmd.CommandText = SQLDeleteFolderURI.ToString();
                                    break;
                                case WebType:
                                    cmd.CommandText = SQLDeleteWebPage.ToString();
                                    break;
                            }

                            // @pPath was blanked for the link delete and is set back to the URI's
                            // path for the table delete.
                            cmd.Parameters["@pPath"].Value = mfUri.Path;
                            cmd.ExecuteNonQuery();
                            tr.Commit();
                            retval = true;
                        }

                        catch (Exception e)
                        {
                            retval = false;
                            if (DBConnection.dbLog != null)
                            {
                                DBConnection.dbLog.Write("MagicFolder.SaveUriToDatabase():\t" + e.Message);
                                DBConnection.dbLog.Write("Failed To Save " + mfUri.Path);
                            }

                            try
                            {
                                tr.Rollback();
                            }

                            catch (SqlException er)
                            {
                                retval = false;
                                if (DBConnection.dbLog != null)
                                {
                                    DBConnection.dbLog.Write("MagicFolder.SaveUriToDatabase():\t" + er.Message);
                                    DBConnection.dbLog.Write("Failed To roll back database changes.");
                                }
                            }
                        }

                        finally
                        {
                            if (cmd != null)
                            {
                                cmd.Dispose();
                            }
                        }
                    }
                }

                catch (Exception DBExc)
                {
                    retval = false;
                    MessageBox.Show(DBExc.Message + "Failed to load files to Magic Folder.");
                }

                finally
                {
                    if (cnn != null)
                    {
                        if (cnn.State != System.Data.ConnectionState.Closed)
                        {
                            cnn.Close();
                        }
                    }
                }
            }

            if (retval == true)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Unlinks each queued URI from this folder only, then deletes the URI's GlobalID row and
        /// its table row only while no Network link still points at the URI, so a URI kept by
        /// another folder survives. Each URI has its own transaction and the result is the outcome
        /// of the last URI that committed or failed.
        /// </summary>
        public bool DeleteUriFromDatabase_NOTWORKING_YET()
        {
            bool retval = false;
            if (this.uris_ == null)
            {
                return false;
            }

            // Plain SELECTs with no 0 fallback: a missing row makes ExecuteScalar return null,
            // which the checks below treat as a reason to roll back and skip the URI.
            StringBuilder SQLSelectFileLocalID = new StringBuilder();
            SQLSelectFileLocalID.Append("\t\tSelect Top 1 LocalID FROM FileTable\tWHERE Path=@pPath");

            StringBuilder SQLSelectFolderLocalID = new StringBuilder();
            SQLSelectFolderLocalID.Append("\t\tSelect Top 1 LocalID FROM FolderTable WHERE Path=@pPath");

            StringBuilder SQLSelectWebLocalID = new StringBuilder();
            SQLSelectWebLocalID.Append("\t\tSelect Top 1 LocalID FROM WebPage\tWHERE URL=@pPath");

            StringBuilder SQLSelectGlobalID = new StringBuilder();
            SQLSelectGlobalID.Append("\t\tSelect Top 1 GlobalID FROM GlobalID WHERE LocalID=@pLocalID AND Type=@pType");

            // Deletes only the link from this folder, by FromGlobalID, to the URI.
            StringBuilder SQLDeleteNetwork = new StringBuilder();
            SQLDeleteNetwork.Append("\tDELETE FROM Network WHERE FromGlobalID=@pFromGlobalID AND ToGlobalID=@pToGlobalID");

            StringBuilder SQLDeleteGlobalID = new StringBuilder();
            // The NOT EXISTS guard runs after this folder's link is gone, so it sees only links
            // from other folders; while any remain, the GlobalID row stays.
            SQLDeleteGlobalID.Append(" IF NOT EXISTS(SELECT 1 FROM Network WHERE ToGlobalID=@pToglobalID)");
            SQLDeleteGlobalID.Append(" BEGIN");
            SQLDeleteGlobalID.Append("\tDELETE FROM GlobalID WHERE LocalID=@pLocalID AND Type=@pType");
            SQLDeleteGlobalID.Append(" END");

            StringBuilder SQLDeleteFileURI = new StringBuilder();
            // The same guard protects the table row. Both guarded deletes read @pToGlobalID, which
            // still holds the URI's GlobalID from the link delete because nothing resets it in
            // between.
            SQLDeleteFileURI.Append(" IF NOT EXISTS(SELECT 1 FROM Network WHERE ToGlobalID=@pToglobalID)");
            SQLDeleteFileURI.Append(" BEGIN");
            SQLDeleteFileURI.Append("\tDELETE FROM FileTable\tWHERE Path=@pPath");
            SQLDeleteFileURI.Append(" END");

            StringBuilder SQLDeleteFolderURI = new StringBuilder();
            SQLDeleteFolderURI.Append(" IF NOT EXISTS(SELECT 1 FROM Network WHERE ToGlobalID=@pToglobalID)");
            SQLDeleteFolderURI.Append(" BEGIN");
            SQLDeleteFolderURI.Append("\tDELETE FROM FolderTable\tWHERE Path=@pPath");
            SQLDeleteFolderURI.Append(" END");

            StringBuilder SQLDeleteWebPage = new StringBuilder();
            SQLDeleteWebPage.Append(" IF NOT EXISTS(SELECT 1 FROM Network WHERE ToGlobalID=@pToglobalID)");
            SQLDeleteWebPage.Append(" BEGIN");
            SQLDeleteWebPage.Append("\tDELETE FROM WebPage\tWHERE URL=@pPath");
            SQLDeleteWebPage.Append(" END");

            if (MagicFolder.connectionString == "" || MagicFolder.connectionString == null)
            {
                return false;
            }

            int localID, globalID;
            using (SqlConnection cnn = new SqlConnection(MagicFolder.connectionString))
            {
                if (cnn == null)
                {
                    return false;
                }

                try
                {
                    int i;
                    for (i = 0; i < 10; i++)
                    {
                        if (cnn.State == System.Data.ConnectionState.Closed)
                        {
                            cnn.Open();
                        }
                        else if (cnn.State == System.Data.ConnectionState.Open || cnn.State == System.Data.ConnectionState.Connecting)
                        {
                            break;
                        }

                        Thread.Sleep(200);
                    }

                    SqlCommand cmd = cnn.CreateCommand();
                    cmd.Connection = cnn;

                    SqlParameter p = cmd.Parameters.Add("@pPath", SqlDbType.NVarChar, 1000);
                    p.Direction = ParameterDirection.Input;
                    p = cmd.Parameters.Add("@pDescription", SqlDbType.NVarChar, 1000);
                    p.Direction = ParameterDirection.Input;
                    p = cmd.Parameters.Add("@pType", SqlDbType.TinyInt);
                    p.Direction = ParameterDirection.Input;
                    p = cmd.Parameters.Add("@pLocalID", SqlDbType.BigInt);
                    p.Direction = ParameterDirection.Input;
                    p = cmd.Parameters.Add("@pFromGlobalID", SqlDbType.BigInt);
                    p.Direction = ParameterDirection.Input;
                    p = cmd.Parameters.Add("@pToGlobalID", SqlDbType.BigInt);
                    p.Direction = ParameterDirection.InputOutput;

                    foreach (MagicFolderUri mfUri in this.uris_)
                    {
                        SqlTransaction tr = cnn.BeginTransaction();
                        cmd.Transaction = tr;
                        try
                        {
                            switch (mfUri.Type)
                            {
                                case FileType:
                                    cmd.CommandText = SQLSelectFileLocalID.ToString();
                                    break;
                                case FolderType:
                                    cmd.CommandText = SQLSelectFolderLocalID.ToString();
                                    break;
                                case WebType:
                                    cmd.CommandText = SQLSelectWebLocalID.ToString();
                                    break;
                            }

                            cmd.Parameters["@pPath"].Value = mfUri.Path;
                            cmd.Parameters["@pDescription"].Value = mfUri.Title;
                            cmd.Parameters["@pType"].Value = Convert.ToInt32(mfUri.Type);
                            cmd.Parameters["@pLocalID"].Value = 0;
                            cmd.Parameters["@pFromGlobalID"].Value = 0;
                            cmd.Parameters["@pToGlobalID"].Value = 0;

                            string lID = null;
                            object obj = cmd.ExecuteScalar();
                            if (obj != null)
                            {
                                lID = obj.ToString();
                            }

                            if (lID == null)
                            {
                                tr.Rollback();
                                continue;
                            }

                            localID = Convert.ToInt32(lID);

                            cmd.CommandText = SQLSelectGlobalID.ToString();

                            cmd.Parameters["@pLocalID"].Value = localID;
                            cmd.Parameters["@pType"].Value = Convert.ToInt32(mfUri.Type);
                            cmd.Parameters["@pPath"].Value = mfUri.Path;
                            cmd.Parameters["@pDescription"].Value = mfUri.Title;
                            cmd.Parameters["@pFromGlobalID"].Value = 0;
                            cmd.Parameters["@pToGlobalID"].Value = 0;

                            lID = null;
                            obj = cmd.ExecuteScalar();
                            if (obj != null)
                            {
                                lID = obj.ToString();
                            }

                            if (lID == null)
                            {
                                tr.Rollback();
                                continue;
                            }

                            globalID = Convert.ToInt32(lID);

                            cmd.CommandText = SQLDeleteNetwork.ToString();
                            // this.ID is the folder's GlobalID set by Save; a null ID converts to
                            // 0.
                            cmd.Parameters["@pFromGlobalID"].Value = Convert.ToInt32(this.ID);
                            cmd.Parameters["@pToGlobalID"].Value = globalID;
                            cmd.Parameters["@pPath"].Value = string.Empty;
                            cmd.Parameters["@pDescription"].Value = string.Empty;
                            cmd.Parameters["@pType"].Value = 0;
                            cmd.Parameters["@pLocalID"].Value = 0;
                            cmd.ExecuteNonQuery();

                            // @pToGlobalID is not reset here, so the guard in this batch checks
                            // the URI's own GlobalID.
                            cmd.CommandText = SQLDeleteGlobalID.ToString();
                            cmd.Parameters["@pType"].Value = Convert.ToInt32(mfUri.Type);
                            cmd.Parameters["@pLocalID"].Value = localID;
                            cmd.ExecuteNonQuery();

                            switch (mfUri.Type)
                            {
                                case FileType:
                                    cmd.CommandText = SQLDeleteFileURI.ToString();
                                    break;
                                case FolderType:
                                    cmd.CommandText = SQLDeleteFolderURI.ToString();
                                    break;
                                case WebType:
                                    cmd.CommandText = SQLDeleteWebPage.ToString();
                                    break;
                            }

                            // @pPath was blanked for the link delete and is restored so the
                            // guarded table delete matches the URI's path.
                            cmd.Parameters["@pPath"].Value = mfUri.Path;
                            cmd.ExecuteNonQuery();
                            tr.Commit();
                            retval = true;
                        }

                        catch (Exception e)
                        {
                            retval = false;
                            if (DBConnection.dbLog != null)
                            {
                                DBConnection.dbLog.Write("MagicFolder.SaveUriToDatabase():\t" + e.Message);
                                DBConnection.dbLog.Write("Failed To Save " + mfUri.Path);
                            }

                            try
                            {
                                tr.Rollback();
                            }

                            catch (SqlException er)
                            {
                                retval = false;
                                if (DBConnection.dbLog != null)
                                {
                                    DBConnection.dbLog.Write("MagicFolder.SaveUriToDatabase():\t" + er.Message);
                                    DBConnection.dbLog.Write("Failed To roll back database changes.");
                                }
                            }
                        }

                        finally
                        {
                            if (cmd != null)
                            {
                                cmd.Dispose();
                            }
                        }
                    }
                }

                catch (Exception DBExc)
                {
                    retval = false;
                    MessageBox.Show(DBExc.Message + "Failed to load files to Magic Folder.");
                }

                finally
                {
                    if (cnn != null)
                    {
                        if (cnn.State != System.Data.ConnectionState.Closed)
                        {
                            cnn.Close();
                        }
                    }
                }
            }

            if (retval == true)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Applies a rename for each queued URI, matching stored rows by the URI's OldPath and
        /// moving them to its Path. When the new path is already stored, the old row is merged into
        /// that one: its links move across and its GlobalID and table row are deleted. For a
        /// folder, every stored file whose path starts with the old folder path is moved in the
        /// same transaction. Progress and cancellation go through worker and e when both are given,
        /// and the result is the outcome of the last URI processed.
        /// </summary>
        public bool RenameUriToDatabase(bool exactMatch, BackgroundWorker worker, DoWorkEventArgs e)
        {
            bool retval = false;
            if (this.uris_ == null)
            {
                return false;
            }

            // These lookups take the new path (@pPath), not the old one, and return 0 when that
            // path is not stored yet.
            StringBuilder SQLSelectFileLocalID = new StringBuilder();

            SQLSelectFileLocalID.Append("\tIF EXISTS(SELECT 1 FROM FileTable WHERE Path=@pPath)");
            SQLSelectFileLocalID.Append("\tBEGIN\t");
            SQLSelectFileLocalID.Append("\t\tSelect Top 1 LocalID FROM FileTable\tWHERE Path=@pPath");
            SQLSelectFileLocalID.Append("\tEND");
            SQLSelectFileLocalID.Append("\tELSE");
            SQLSelectFileLocalID.Append("\tBEGIN");
            SQLSelectFileLocalID.Append("\t\tSelect 0");
            SQLSelectFileLocalID.Append("\tEND");

            StringBuilder SQLSelectFolderLocalID = new StringBuilder();

            SQLSelectFolderLocalID.Append("\tIF EXISTS(SELECT 1 FROM FolderTable WHERE Path=@pPath)");
            SQLSelectFolderLocalID.Append("\tBEGIN\t");
            SQLSelectFolderLocalID.Append("\t\tSelect Top 1 LocalID FROM FolderTable WHERE Path=@pPath");
            SQLSelectFolderLocalID.Append("\tEND");
            SQLSelectFolderLocalID.Append("\tELSE");
            SQLSelectFolderLocalID.Append("\tBEGIN");
            SQLSelectFolderLocalID.Append("\t\tSelect 0");
            SQLSelectFolderLocalID.Append("\tEND");

            StringBuilder SQLSelectWebLocalID = new StringBuilder();

            SQLSelectWebLocalID.Append("\tIF EXISTS(SELECT 1 FROM WebPage WHERE URL=@pPath)");
            SQLSelectWebLocalID.Append("\tBEGIN\t");
            SQLSelectWebLocalID.Append("\t\tSelect Top 1 LocalID FROM WebPage WHERE URL=@pPath");
            SQLSelectWebLocalID.Append("\tEND");
            SQLSelectWebLocalID.Append("\tELSE");
            SQLSelectWebLocalID.Append("\tBEGIN");
            SQLSelectWebLocalID.Append("\t\tSelect 0");
            SQLSelectWebLocalID.Append("\tEND");

            StringBuilder SQLSelectGlobalID = new StringBuilder();

            // Finds the GlobalID of the row already stored under the new path, or 0 when there is
            // none.
            SQLSelectGlobalID.Append("\tIF EXISTS(Select 1 FROM GlobalID WHERE LocalID=@pLocalID AND Type=@pType)");
            SQLSelectGlobalID.Append(" BEGIN");
            SQLSelectGlobalID.Append("\t\tSelect Top 1 GlobalID FROM GlobalID WHERE LocalID=@pLocalID AND Type=@pType");
            SQLSelectGlobalID.Append(" END");
            SQLSelectGlobalID.Append(" ELSE");
            SQLSelectGlobalID.Append(" BEGIN");
            SQLSelectGlobalID.Append("\t\tSelect 0");
            SQLSelectGlobalID.Append(" END");

            StringBuilder SQLUpdateFileURI = new StringBuilder();
            // Runs only when the old path is stored. If the new path is free, the row is renamed
            // in place and keeps its LocalID, GlobalID and links; otherwise the old row is merged
            // into the stored one as in the ELSE branch.
            SQLUpdateFileURI.Append("\tIF EXISTS(SELECT Top 1 LocalID FROM FileTable WHERE Path=@pOldPath)");
            SQLUpdateFileURI.Append("\t\tBEGIN");
            SQLUpdateFileURI.Append("\t\t\tIF NOT EXISTS(SELECT Top 1 LocalID FROM FileTable WHERE Path=@pPath)");
            SQLUpdateFileURI.Append("\t\t\t\tBEGIN");
            SQLUpdateFileURI.Append("\t\t\t\t\tUPDATE FileTable");
            SQLUpdateFileURI.Append("\t\t\t\t\tSET Path = @pPath, Description = @pDescription");
            SQLUpdateFileURI.Append("\t\t\t\t\tWHERE Path=@pOldPath");
            SQLUpdateFileURI.Append("\t\t\t\tEND");
            SQLUpdateFileURI.Append("\t\t\t\tELSE");
            SQLUpdateFileURI.Append("\t\t\t\tBEGIN");
            SQLUpdateFileURI.Append("\t\t\t\t\tUPDATE Network");
            SQLUpdateFileURI.Append("\t\t\t\t\tSET ToGlobalID=@pToGlobalID");
            SQLUpdateFileURI.Append("\t\t\t\t\tWHERE ToGlobalID IN ");
            SQLUpdateFileURI.Append("\t\t\t\t\t(SELECT ALL GlobalID FROM GlobalID WHERE Type=@pType AND LocalID IN");
            SQLUpdateFileURI.Append("\t\t\t\t\t(Select ALL LocalID FROM FileTable WHERE Path=@pOldPath))");
            // The NOT IN clause skips folders already linked to the target, so the move creates no
            // duplicate pair, and those folders' old links go in the DELETE that follows. With
            // folder F1 linked to both rows and F2 to the old one only, F2's link is moved, F1's
            // old link is deleted, and each keeps one link.
            SQLUpdateFileURI.Append("\t\t\t\t\tAND FromGlobalID NOT IN");
            SQLUpdateFileURI.Append("\t\t\t\t\t(SELECT ALL FromGlobalID FROM Network WHERE");
            SQLUpdateFileURI.Append("\t\t\t\t\tToGlobalID=@pToGlobalID AND FromGlobalID IN");
            SQLUpdateFileURI.Append("\t\t\t\t\t(SELECT ALL FromGlobalID FROM Network WHERE ToGlobalID=@pToGlobalID))");
            SQLUpdateFileURI.Append("\t\t\t\t\tDELETE FROM Network WHERE ToGlobalID IN");
            SQLUpdateFileURI.Append("\t\t\t\t\t(SELECT ALL GlobalID FROM GlobalID WHERE Type=@pType AND LocalID IN");
            SQLUpdateFileURI.Append("\t\t\t\t\t(Select ALL LocalID FROM FileTable WHERE Path=@pOldPath))");
            // After the links, the old GlobalID row and then the old table row are removed, both
            // found through the old path.
            SQLUpdateFileURI.Append("\t\t\t\t\tDELETE FROM GlobalID WHERE Type=@pType AND LocalID IN");
            SQLUpdateFileURI.Append("\t\t\t\t\t(Select ALL LocalID FROM FileTable WHERE Path=@pOldPath)");
            SQLUpdateFileURI.Append("\t\t\t\t\tDELETE FROM FileTable WHERE Path=@pOldPath");
            SQLUpdateFileURI.Append("\t\t\t\tEND");
            SQLUpdateFileURI.Append("\t\tEND");

            StringBuilder SQLUpdateFolderURI = new StringBuilder();
            // Same rename-or-merge batch for FolderTable rows, using the folder's old and new
            // paths.
            SQLUpdateFolderURI.Append("\tIF EXISTS(SELECT Top 1 LocalID FROM FolderTable WHERE Path=@pOldPath)");
            SQLUpdateFolderURI.Append("\t\tBEGIN");
            SQLUpdateFolderURI.Append("\t\t\tIF NOT EXISTS(SELECT Top 1 LocalID FROM FolderTable WHERE Path=@pPath)");
            SQLUpdateFolderURI.Append("\t\t\t\tBEGIN");
            SQLUpdateFolderURI.Append("\t\t\t\t\tUPDATE FolderTable");
            SQLUpdateFolderURI.Append("\t\t\t\t\tSET Path = @pPath, Description = @pDescription");
            SQLUpdateFolderURI.Append("\t\t\t\t\tWHERE Path=@pOldPath");
            SQLUpdateFolderURI.Append("\t\t\t\tEND");
            SQLUpdateFolderURI.Append("\t\t\t\tELSE");
            SQLUpdateFolderURI.Append("\t\t\t\tBEGIN");
            SQLUpdateFolderURI.Append("\t\t\t\t\tUPDATE Network");
            SQLUpdateFolderURI.Append("\t\t\t\t\tSET ToGlobalID=@pToGlobalID");
            SQLUpdateFolderURI.Append("\t\t\t\t\tWHERE ToGlobalID IN ");
            SQLUpdateFolderURI.Append("\t\t\t\t\t(SELECT ALL GlobalID FROM GlobalID WHERE Type=@pType AND LocalID IN");
            SQLUpdateFolderURI.Append("\t\t\t\t\t(Select ALL LocalID FROM FolderTable WHERE Path=@pOldPath))");
            SQLUpdateFolderURI.Append("\t\t\t\t\tAND FromGlobalID NOT IN");
            SQLUpdateFolderURI.Append("\t\t\t\t\t(SELECT ALL FromGlobalID FROM Network WHERE");
            SQLUpdateFolderURI.Append("\t\t\t\t\tToGlobalID=@pToGlobalID AND FromGlobalID IN");
            SQLUpdateFolderURI.Append("\t\t\t\t\t(SELECT ALL FromGlobalID FROM Network WHERE ToGlobalID=@pToGlobalID))");
            SQLUpdateFolderURI.Append("\t\t\t\t\tDELETE FROM Network WHERE ToGlobalID IN");
            SQLUpdateFolderURI.Append("\t\t\t\t\t(SELECT ALL GlobalID FROM GlobalID WHERE Type=@pType AND LocalID IN");
            SQLUpdateFolderURI.Append("\t\t\t\t\t(Select ALL LocalID FROM FolderTable WHERE Path=@pOldPath))");
            SQLUpdateFolderURI.Append("\t\t\t\t\tDELETE FROM GlobalID WHERE Type=@pType AND LocalID IN");
            SQLUpdateFolderURI.Append("\t\t\t\t\t(Select ALL LocalID FROM FolderTable WHERE Path=@pOldPath)");
            SQLUpdateFolderURI.Append("\t\t\t\t\tDELETE FROM FolderTable WHERE Path=@pOldPath");
            SQLUpdateFolderURI.Append("\t\t\t\tEND");
            SQLUpdateFolderURI.Append("\t\tEND");

            StringBuilder SQLSelectFilesInFolder = new StringBuilder();
            // Returns the LocalID of every file whose path matches the LIKE pattern, or one row
            // holding 0 when none does. The caller passes the old folder path followed by %.
            SQLSelectFilesInFolder.Append("\tIF EXISTS(SELECT TOP 1 LocalID FROM FileTable WHERE Path LIKE @pOldPath)");
            SQLSelectFilesInFolder.Append("\t\tBEGIN");
            SQLSelectFilesInFolder.Append("\t\t\tSELECT ALL LocalID FROM FileTable WHERE Path LIKE @pOldPath");
            SQLSelectFilesInFolder.Append("\t\tEND");
            SQLSelectFilesInFolder.Append("\tELSE");
            SQLSelectFilesInFolder.Append("\t\tBEGIN");
            SQLSelectFilesInFolder.Append("\t\t\tSELECT 0 LocalID");
            SQLSelectFilesInFolder.Append("\t\tEND");

            if (MagicFolder.connectionString == "" || MagicFolder.connectionString == null)
            {
                return false;
            }

            int localID, globalID;
            using (SqlConnection cnn = new SqlConnection(MagicFolder.connectionString))
            {
                if (cnn == null)
                {
                    return false;
                }

                try
                {
                    int i;
                    for (i = 0; i < 10; i++)
                    {
                        if (cnn.State == System.Data.ConnectionState.Closed)
                        {
                            cnn.Open();
                        }
                        else if (cnn.State == System.Data.ConnectionState.Open || cnn.State == System.Data.ConnectionState.Connecting)
                        {
                            break;
                        }

                        Thread.Sleep(200);
                    }

                    SqlCommand cmd = cnn.CreateCommand();
                    cmd.Connection = cnn;

                    SqlParameter p = cmd.Parameters.Add("@pPath", SqlDbType.NVarChar, 1000);
                    p.Direction = ParameterDirection.Input;
                    p = cmd.Parameters.Add("@pOldPath", SqlDbType.NVarChar, 1000);
                    p.Direction = ParameterDirection.Input;
                    p = cmd.Parameters.Add("@pDescription", SqlDbType.NVarChar, 1000);
                    p.Direction = ParameterDirection.Input;
                    p = cmd.Parameters.Add("@pType", SqlDbType.TinyInt);
                    p.Direction = ParameterDirection.Input;
                    p = cmd.Parameters.Add("@pLocalID", SqlDbType.BigInt);
                    p.Direction = ParameterDirection.Input;
                    p = cmd.Parameters.Add("@pFromGlobalID", SqlDbType.BigInt);
                    p.Direction = ParameterDirection.Input;
                    p = cmd.Parameters.Add("@pToGlobalID", SqlDbType.BigInt);
                    p.Direction = ParameterDirection.InputOutput;

                    // count drives progress as each URI starts: with 4 URIs the reports are 25,
                    // 50, 75 and 100.
                    int count = 0;
                    foreach (MagicFolderUri mfUri in this.uris_)
                    {
                        count++;
                        // Progress and cancellation are used only when both worker and e are
                        // given, and ReportProgress throws unless the worker allows progress
                        // reports. A cancel breaks before this URI's transaction opens, so nothing
                        // is started for it.
                        if ((worker != null) && (e != null))
                        {
                            if (worker.CancellationPending == true)
                            {
                                e.Cancel = true;
                                break;
                            }

                            worker.ReportProgress((count * 100) / this.uris_.Count);
                        }

                        SqlTransaction tr = cnn.BeginTransaction();
                        cmd.Transaction = tr;
                        
                        // The stored description falls back to the file name for a rooted path and
                        // to the whole path otherwise: "C:\Docs\a.txt" with no title stores
                        // "a.txt", while "docs\a.txt" stores "docs\a.txt".
                        string titleToSave;
                        if (Path.IsPathRooted(mfUri.Path) == true)
                        {
                            if ((mfUri.Title == null) || (mfUri.Title == ""))
                            {
                                titleToSave = Path.GetFileName(mfUri.Path);
                            }
                            else
                            {
                                titleToSave = mfUri.Title;
                            }
                        }
                        else
                        {
                            if ((mfUri.Title == null) || (mfUri.Title == ""))
                            {
                                titleToSave = mfUri.Path;
                            }
                            else
                            {
                                titleToSave = mfUri.Title;
                            }
                        }

                        try
                        {
                            // A result above 0 from this lookup means the rename target is already
                            // stored, which turns the update below into a merge.
                            switch (mfUri.Type)
                            {
                                case FileType:
                                    cmd.CommandText = SQLSelectFileLocalID.ToString();
                                    break;
                                case FolderType:
                                    cmd.CommandText = SQLSelectFolderLocalID.ToString();
                                    break;
                                case WebType:
                                    cmd.CommandText = SQLSelectWebLocalID.ToString();
                                    break;
                            }

                            cmd.Parameters["@pPath"].Value = mfUri.Path;
                            cmd.Parameters["@pOldPath"].Value = mfUri.OldPath;
                            cmd.Parameters["@pDescription"].Value = titleToSave;
                            cmd.Parameters["@pType"].Value = Convert.ToInt32(mfUri.Type);
                            cmd.Parameters["@pLocalID"].Value = 0;
                            cmd.Parameters["@pFromGlobalID"].Value = 0;
                            cmd.Parameters["@pToGlobalID"].Value = 0;

                            object obj = cmd.ExecuteScalar();
                            if (obj != null)
                            {
                                localID = Convert.ToInt32(obj.ToString());
                            }
                            else
                            {
                                localID = 0;
                            }

                            cmd.CommandText = SQLSelectGlobalID.ToString();
                            // Only a stored target gets a GlobalID lookup, and with no target
                            // globalID stays 0. The update batch receives this value as
                            // @pToGlobalID, the row that links are moved to in a merge.
                            if (localID > 0)
                            {
                                cmd.Parameters["@pLocalID"].Value = localID;
                                cmd.Parameters["@pType"].Value = Convert.ToInt32(mfUri.Type);
                                cmd.Parameters["@pPath"].Value = mfUri.Path;
                                cmd.Parameters["@pDescription"].Value = titleToSave;
                                cmd.Parameters["@pFromGlobalID"].Value = 0;
                                cmd.Parameters["@pToGlobalID"].Value = 0;

                                obj = cmd.ExecuteScalar();
                                if (obj != null)
                                {
                                    globalID = Convert.ToInt32(obj.ToString());
                                }
                                else
                                {
                                    globalID = 0;
                                }

                                if (globalID > 0)
                                {
                                    cmd.Parameters["@pToGlobalID"].Value = globalID;
                                }
                            }
                            else
                            {
                                globalID = 0;
                            }

                            switch (mfUri.Type)
                            {
                                case FileType:
                                    cmd.CommandText = SQLUpdateFileURI.ToString();
                                    break;
                                case FolderType:
                                    cmd.CommandText = SQLUpdateFolderURI.ToString();
                                    break;
                                case WebType:
                                    // Web entries get no update batch here. The null CommandText
                                    // reads back as "" and skips the execute below.
                                    cmd.CommandText = null;
                                    break;
                            }

                            if (cmd.CommandText != "")
                            {
                                // @pLocalID and @pToGlobalID carry the target's IDs; the batch
                                // itself chooses between renaming in place and merging.
                                cmd.Parameters["@pLocalID"].Value = localID;
                                cmd.Parameters["@pOldPath"].Value = mfUri.OldPath;
                                cmd.Parameters["@pType"].Value = Convert.ToInt32(mfUri.Type);
                                cmd.Parameters["@pPath"].Value = mfUri.Path;
                                cmd.Parameters["@pDescription"].Value = titleToSave;
                                cmd.Parameters["@pFromGlobalID"].Value = 0;
                                cmd.Parameters["@pToGlobalID"].Value = globalID;
                                cmd.ExecuteNonQuery();
                            }

                            // Move all files stored below the renamed folder to the new location
                            if (mfUri.Type == FolderType)
                            {
                                string newPath = mfUri.Path;
                                string updatePath = mfUri.OldPath;
                                // Both paths get a trailing directory separator, so "C:\Docs" cannot
                                // prefix-match "C:\Docs2". The split below can also cut exactly
                                // after the separator.
                                if (updatePath.EndsWith(Path.DirectorySeparatorChar.ToString()) == false)
                                {
                                    updatePath += Path.DirectorySeparatorChar.ToString();
                                }

                                if (newPath.EndsWith(Path.DirectorySeparatorChar.ToString()) == false)
                                {
                                    newPath += Path.DirectorySeparatorChar.ToString();
                                }

                                // IDs are gathered first and the reader is closed before the loop
                                // below runs further statements on this same connection, which an
                                // open reader would block.
                                ArrayList localIDList = new ArrayList();

                                string SQLUpdate = SQLSelectFilesInFolder.ToString();
                                // The trailing % makes the LIKE a prefix match on the old folder:
                                // "C:\Old\%" matches "C:\Old\a.txt" and "C:\Old\sub\b.txt". With
                                // no match, the batch's single 0 row puts one 0 in the list.
                                cmd.Parameters["@pOldPath"].Value = updatePath + "%";

                                cmd.CommandText = SQLUpdate;

                                SqlDataReader dr = cmd.ExecuteReader();

                                try
                                {
                                    while (dr.Read())
                                    {
                                        localIDList.Add(Convert.ToInt32(dr["LocalID"].ToString()));
                                    }
                                }

                                catch (Exception excp)
                                {
                                    string message = excp.Message;
                                    throw;
                                }

                                finally
                                {
                                    if (dr != null)
                                    {
                                        dr.Close();
                                    }
                                }

                                // Progress restarts for the file loop: with 8 files it reports 12,
                                // 25, 37, 50, 62, 75, 87 and 100. A cancel here leaves only this
                                // loop; the files moved so far are committed with the folder, and
                                // the outer loop stops at its next check.
                                int subCount = 0;

                                foreach (int id in localIDList)
                                {
                                    subCount++;
                                    if ((worker != null) && (e != null))
                                    {
                                        if (worker.CancellationPending == true)
                                        {
                                            e.Cancel = true;
                                            break;
                                        }

                                        worker.ReportProgress((subCount * 100) / localIDList.Count);
                                    }

                                    try
                                    {
                                        cmd.Parameters["@pLocalID"].Value = id;
                                        // The current path is read back by ID, so each file is
                                        // mapped from the value stored now.
                                        cmd.CommandText = "SELECT Path FROM FileTable WHERE LocalID=@pLocalID";
                                        string path = "";
                                        obj = cmd.ExecuteScalar();
                                        if (obj != null)
                                        {
                                            path = obj.ToString();
                                        }

                                        string newUrl = "";

                                        // With exactMatch only files directly inside the old
                                        // folder move: the file's directory plus a separator must
                                        // equal updatePath, ignoring case. "C:\Old\a.txt" becomes
                                        // "C:\New\a.txt", while "C:\Old\sub\b.txt" is skipped.
                                        if (exactMatch == true)
                                        {
                                            // find the point where the update url exists in the path
                                            if (Path.GetDirectoryName(path).ToLower() + Path.DirectorySeparatorChar.ToString() == updatePath.ToLower())
                                            {
                                                newUrl = newPath + Path.GetFileName(path);
                                            }
                                            else
                                            {
                                                continue;
                                            }
                                        }
                                        else
                                        {
                                            // Otherwise the text after the first case-insensitive
                                            // occurrence of updatePath is appended to newPath: in
                                            // "C:\Old\sub\b.txt" the prefix "C:\Old\" sits at
                                            // index 0 with length 7, giving "C:\New\sub\b.txt". A
                                            // path that ends where the prefix ends maps to newPath
                                            // itself.
                                            int indexPoint = path.ToLower().IndexOf(updatePath.ToLower());
                                            if (indexPoint + updatePath.Length >= path.Length)
                                            {
                                                newUrl = newPath;
                                            }
                                            else if (indexPoint > -1)
                                            {
                                                newUrl = newPath + path.Substring(indexPoint + updatePath.Length);
                                            }
                                            else
                                            {
                                                continue;
                                            }
                                        }

                                        // check if the new url already exists in the database
                                        cmd.Parameters["@pPath"].Value = newUrl;
                                        // ExecuteScalar gives the first matching LocalID or null;
                                        // null leaves existingLocalID empty and selects the plain
                                        // path update at the end.
                                        cmd.CommandText = "SELECT LocalID FROM FileTable WHERE Path=@pPath";
                                        obj = cmd.ExecuteScalar();
                                        string existingLocalID = "";
                                        if (obj != null)
                                        {
                                            existingLocalID = obj.ToString();
                                        }

                                        if ((existingLocalID != null) && (existingLocalID != ""))
                                        {
                                            // check if the topic is already linked to the
                                            // existing file in the database
                                            cmd.Parameters["@pLocalID"].Value = Convert.ToInt32(existingLocalID);
                                            // The literal 6 is FileType. A stored target with no
                                            // GlobalID row of that type has no links at all.
                                            cmd.CommandText = "SELECT GlobalID FROM GlobalID WHERE Type=6 AND LocalID=@pLocalID";
                                            string existingFileGlobalID = "";
                                            obj = cmd.ExecuteScalar();
                                            if (obj != null)
                                            {
                                                existingFileGlobalID = obj.ToString();
                                            }

                                            if ((existingFileGlobalID == null) || (existingFileGlobalID == ""))
                                            {
                                                // existing file is not linked to the current topic
                                                cmd.Parameters["@pLocalID"].Value = Convert.ToInt32(existingLocalID);
                                                // The target row has no GlobalID, so it is deleted
                                                // and the current row takes its path. @pPath still
                                                // holds newUrl from the existence check above, which
                                                // the UPDATE below relies on.
                                                cmd.CommandText = "DELETE FROM FileTable WHERE LocalID=@pLocalID";
                                                cmd.ExecuteNonQuery();

                                                cmd.Parameters["@pLocalID"].Value = id;
                                                cmd.CommandText = "SELECT Path FROM FileTable WHERE LocalID=@pLocalID";
                                                obj = cmd.ExecuteScalar();
                                                if (obj != null)
                                                {
                                                    path = obj.ToString();
                                                }
                                                else
                                                {
                                                    path = "";
                                                }

                                                SQLUpdate = "UPDATE FileTable ";
                                                SQLUpdate += "SET Path=@pPath";
                                                SQLUpdate += " WHERE LocalID=@pLocalID";
                                                cmd.Parameters["@pLocalID"].Value = id;
                                                cmd.CommandText = SQLUpdate;
                                                cmd.ExecuteNonQuery();
                                            }
                                            else
                                            {
                                                // The target has a GlobalID; whether the current
                                                // file has one decides between merging into the
                                                // target and dropping the current row.
                                                cmd.Parameters["@pLocalID"].Value = id;
                                                cmd.CommandText = "SELECT GlobalID FROM GlobalID WHERE Type=6 AND LocalID=@pLocalID";
                                                string currentFileGlobalID = "";
                                                obj = cmd.ExecuteScalar();
                                                if (obj != null)
                                                {
                                                    currentFileGlobalID = obj.ToString();
                                                }

                                                if ((currentFileGlobalID != null) && (currentFileGlobalID != ""))
                                                {
                                                    // Merges the current file into the target in one
                                                    // batch: links move from the current GlobalID
                                                    // (@pFromGlobalID) to the target's, skipping folders
                                                    // already linked to the target, then the leftover
                                                    // links, the current GlobalID row and the current
                                                    // FileTable row are deleted. Here @pFromGlobalID
                                                    // holds a file's GlobalID, not a folder's.
                                                    cmd.Parameters["@pToGlobalID"].Value = Convert.ToInt32(existingFileGlobalID);
                                                    cmd.Parameters["@pFromGlobalID"].Value = Convert.ToInt32(currentFileGlobalID);
                                                    cmd.Parameters["@pLocalID"].Value = id;
                                                    cmd.CommandText = "UPDATE Network"
                                                                    + " SET ToGlobalID=@pToGlobalID"
                                                                    + " WHERE ToGlobalID=@pFromGlobalID"
                                                                    + " AND FromGlobalID NOT IN ("
                                                                    + "    SELECT FromGlobalID FROM Network WHERE"
                                                                    + "        FromGlobalID IN ("
                                                                    + " SELECT FromGlobalID FROM Network WHERE ToGlobalID="
                                                                    + "@pFromGlobalID)"
                                                                    + "       AND ToGlobalID=@pToGlobalID)"
                                                                    + "; DELETE FROM Network WHERE ToglobalID=@pFromGlobalID"
                                                                    + "; DELETE FROM GlobalID WHERE GlobalID=@pFromGlobalID"
                                                                    + "; DELETE FROM FileTable WHERE LocalID=@pLocalID";
                                                    cmd.ExecuteNonQuery();
                                                }
                                                else
                                                {
                                                    // alread existed in filetable, but not linked to this topic
                                                    cmd.Parameters["@pLocalID"].Value = id;
                                                    // The current row has no links, so it is dropped and
                                                    // the stored target stays as it is.
                                                    cmd.CommandText = "DELETE FROM FileTable WHERE LocalID=@pLocalID";
                                                    cmd.ExecuteNonQuery();
                                                }
                                            }
                                        }
                                        else
                                        {
                                            // otherwise update the old path to a new path for this file
                                            SQLUpdate = "UPDATE FileTable ";
                                            SQLUpdate += "SET Path=@pPath";
                                            SQLUpdate += " WHERE LocalID=@pLocalID";
                                            cmd.Parameters["@pLocalID"].Value = id;
                                            cmd.CommandText = SQLUpdate;
                                            cmd.ExecuteNonQuery();
                                        }
                                    }
                                    catch
                                    {
                                        // Rethrows to the per-URI catch, so one failing file rolls
                                        // back the folder's own update and every file moved before
                                        // it.
                                        throw;
                                    }
                                }
                            }

                            // The commit covers the folder or file update and all file moves for
                            // this URI at once.
                            tr.Commit();
                            retval = true;
                        }

                        catch (Exception excp)
                        {
                            retval = false;
                            if (DBConnection.dbLog != null)
                            {
                                DBConnection.dbLog.Write("MagicFolder.SaveUriToDatabase():\t" + excp.Message);
                                DBConnection.dbLog.Write("Failed To Save " + mfUri.Path);
                            }

                            try
                            {
                                tr.Rollback();
                            }

                            catch (SqlException er)
                            {
                                retval = false;
                                if (DBConnection.dbLog != null)
                                {
                                    DBConnection.dbLog.Write("MagicFolder.SaveUriToDatabase():\t" + er.Message);
                                    DBConnection.dbLog.Write("Failed To roll back database changes.");
                                }
                            }
                        }

                        finally
                        {
                            if (cmd != null)
                            {
                                cmd.Dispose();
                            }
                        }
                    }
                }

                catch (Exception DBExc)
                {
                    retval = false;
                    // Errors outside the per-URI handling, such as opening the connection, go to a
                    // message box and make the method return false.
                    MessageBox.Show(DBExc.Message + "Failed to load files to Magic Folder.");
                }

                finally
                {
                    if (cnn != null)
                    {
                        if (cnn.State != System.Data.ConnectionState.Closed)
                        {
                            cnn.Close();
                        }
                    }
                }
            }

            if (retval == true)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Returns every stored file whose path starts with the folder path s, newest LastAccess
        /// first. Returns null for an empty or unrooted path, a missing connection string or an
        /// error.
        /// </summary>
        public ArrayList SearchFilesWithinAFolder(string s)
        {
            bool ret = true;
            ArrayList pathArray = new ArrayList();
            if ((s == null) || (s == "") || (Path.IsPathRooted(s) == false))
            {
                return null;
            }

            if (MagicFolder.connectionString == "" || MagicFolder.connectionString == null)
            {
                return null;
            }

            using (SqlConnection cnn = new SqlConnection(MagicFolder.connectionString))
            {
                try
                {
                    // Opens once, without the retry loop the other methods use; a failure goes to
                    // the catch and the method returns null.
                    cnn.Open();
                    SqlCommand cmd = cnn.CreateCommand();
                    cmd.CommandText = "SELECT Path, Description, LastAccess FROM FileTable WHERE Path LIKE @pPath ORDER BY lastaccess DESC";
                    // s plus % is a prefix match taken exactly as given: without a trailing
                    // separator, "C:\Docs" also matches "C:\Docs2\a.txt".
                    cmd.Parameters.Add("@pPath", SqlDbType.NVarChar, 1000).Value = s + "%";
                    using (SqlDataReader dr = cmd.ExecuteReader())
                    {
                        MagicFileType mft = new MagicFileType();
                        while (dr.Read())
                        {
                            mft.Path = dr["Path"].ToString();
                            mft.Time = dr["LastAccess"].ToString();
                            mft.Description = dr["Description"].ToString();
                            mft.Type = "file";
                            pathArray.Add(mft);
                        }
                    }

                    cmd.Dispose();
                }

                catch (Exception DBExc)
                {
                    ret = false;
                    MessageBox.Show(DBExc.Message + "Failed to load files to Magic Folder.");
                }
            }

            if (ret == true)
            {
                return pathArray;
            }

            return null;
        }

        /// <summary>
        /// Returns up to 500 stored files whose path contains every space-separated word of s,
        /// newest LastAccess first, reporting progress and honouring cancellation through worker
        /// and e. It returns null when s is empty or starts with a space, when no connection string
        /// is set, and on any error; a cancel returns the rows read so far.
        /// </summary>
        public ArrayList SearchFilesInDatabase(string s, BackgroundWorker worker, DoWorkEventArgs e)
        {
            bool ret = true;
            ArrayList pathArray = new ArrayList();
            string[] str = null;
            if ((s == null) || (s == ""))
            {
                ret = false;
            }
            else
            {
                ret = true;
                // Splitting on single spaces gives empty entries for repeated spaces, and those
                // are skipped below; requiring str[0] to be non-empty guarantees the WHERE clause
                // gets at least one condition. "tax  report" splits into "tax", "" and "report".
                str = s.Split(' ');
                if ((str == null) || (str[0] == "") || (str[0] == null))
                {
                    ret = false;
                }
            }

            if (MagicFolder.connectionString == "" || MagicFolder.connectionString == null)
            {
                return null;
            }

            using (SqlConnection cnn = new SqlConnection(MagicFolder.connectionString))
            {
                if (cnn == null)
                {
                    return null;
                }

                try
                {
                    int i;
                    for (i = 0; i < 10; i++)
                    {
                        if (cnn.State == System.Data.ConnectionState.Closed)
                        {
                            cnn.Open();
                        }
                        else if (cnn.State == System.Data.ConnectionState.Open || cnn.State == System.Data.ConnectionState.Connecting)
                        {
                            break;
                        }

                        Thread.Sleep(200);
                    }

                    SqlCommand cmd = cnn.CreateCommand();
                    cmd.Connection = cnn;

                    // With ret false the connection is still opened, but no query runs and the
                    // method returns null.
                    if (ret == true)
                    {
                        string sql = "SELECT TOP 500 Path, Description, LastAccess FROM FileTable WHERE ";

                        int termIndex = 0;
                        foreach (string term in str)
                        {
                            if ((term != null) && (term != ""))
                            {
                                string termParam = "@pTerm" + termIndex;
                                // Each word becomes its own parameter wrapped in % and the
                                // conditions are ANDed: "tax report" gives Path LIKE @pTerm0 AND
                                // Path LIKE @pTerm1 with "%tax%" and "%report%".
                                cmd.Parameters.AddWithValue(termParam, "%" + term + "%");
                                if (termIndex == 0)
                                {
                                    sql += "Path" + " LIKE " + termParam;
                                }
                                else
                                {
                                    sql += " AND" + " Path" + " LIKE " + termParam;
                                }

                                termIndex++;
                            }
                        }

                        sql += " ORDER BY lastaccess DESC";

                        cmd.CommandText = sql;

                        SqlDataReader dr = cmd.ExecuteReader();

                        try
                        {
                            MagicFileType mft = new MagicFileType();
                            int count = 0;
                            while (dr.Read())
                            {
                                count++;
                                // count cycles 1 to 10 and then 0, so the reports run 10, 20, up
                                // to 100, then 0 on the eleventh row and upward again; the value
                                // shows activity, not a share of the total.
                                if (count > 10)
                                {
                                    count = 0;
                                }

                                // worker and e are used without a null check, so both are required
                                // here. ReportProgress throws unless the worker allows progress
                                // reports, and the catch below turns that into a null result.
                                if (worker.CancellationPending == true)
                                {
                                    e.Cancel = true;
                                    break;
                                }
                                else
                                {
                                    worker.ReportProgress(count * 10);
                                }

                                mft.Path = dr["Path"].ToString();
                                mft.Time = dr["LastAccess"].ToString();
                                mft.Description = dr["Description"].ToString();
                                mft.Type = "file";
                                pathArray.Add(mft);
                            }
                        }

                        catch (Exception excp)
                        {
                            // Errors while reading are neither shown nor logged; ret false makes
                            // the method return null.
                            string message = excp.Message;
                            ret = false;
                        }

                        finally
                        {
                            if (dr != null)
                            {
                                dr.Close();
                            }

                            if (cmd != null)
                            {
                                cmd.Dispose();
                            }
                        }
                    }
                }

                catch (Exception DBExc)
                {
                    ret = false;
                    MessageBox.Show(DBExc.Message + "Failed to load files to Magic Folder.");
                }

                finally
                {
                    if (cnn != null)
                    {
                        if (cnn.State != System.Data.ConnectionState.Closed)
                        {
                            cnn.Close();
                        }
                    }
                }
            }

            if (ret == true)
            {
                return pathArray;
            }

            return null;
        }

        /// <summary>
        /// Same as SearchFilesInDatabase for WebPage rows, matching every word against the URL or
        /// every word against the title, and labelling the results "web".
        /// </summary>
        public ArrayList SearchWebInDatabase(string s, BackgroundWorker worker, DoWorkEventArgs e)
        {
            bool ret = true;
            ArrayList pathArray = new ArrayList();
            string[] str = null;
            if ((s == null) || (s == ""))
            {
                ret = false;
            }
            else
            {
                ret = true;
                str = s.Split(' ');
                if ((str == null) || (str[0] == "") || (str[0] == null))
                {
                    ret = false;
                }
            }

            if (MagicFolder.connectionString == "" || MagicFolder.connectionString == null)
            {
                return null;
            }

            using (SqlConnection cnn = new SqlConnection(MagicFolder.connectionString))
            {
                if (cnn == null)
                {
                    return null;
                }

                try
                {
                    int i;
                    for (i = 0; i < 10; i++)
                    {
                        if (cnn.State == System.Data.ConnectionState.Closed)
                        {
                            cnn.Open();
                        }
                        else if (cnn.State == System.Data.ConnectionState.Open || cnn.State == System.Data.ConnectionState.Connecting)
                        {
                            break;
                        }

                        Thread.Sleep(200);
                    }

                    SqlCommand cmd = cnn.CreateCommand();
                    cmd.Connection = cnn;

                    if (ret == true)
                    {
                        string sql = "SELECT TOP 500 URL, Title, LastAccess FROM WebPage WHERE ";

                        int termIndex = 0;
                        foreach (string term in str)
                        {
                            if ((term != null) && (term != ""))
                            {
                                string termParam = "@pTerm" + termIndex;
                                cmd.Parameters.AddWithValue(termParam, "%" + term + "%");
                                if (termIndex == 0)
                                {
                                    sql += "(URL" + " LIKE " + termParam;
                                }
                                else
                                {
                                    sql += " AND" + " URL" + " LIKE " + termParam;
                                }

                                termIndex++;
                            }
                        }

                        // Closes the URL group, which so far reads (URL LIKE @pTerm0 AND URL LIKE
                        // @pTerm1).
                        sql += ")";

                        // termIndex restarts at 0 so the Title conditions refer to the parameters
                        // the URL loop already added; none are added again.
                        termIndex = 0;
                        foreach (string term in str)
                        {
                            if ((term != null) && (term != ""))
                            {
                                string termParam = "@pTerm" + termIndex;
                                if (termIndex == 0)
                                {
                                    sql += " OR (Title" + " LIKE " + termParam;
                                }
                                else
                                {
                                    sql += " AND" + " Title" + " LIKE " + termParam;
                                }

                                termIndex++;
                            }
                        }

                        // The whole filter is (URL LIKE each word) OR (Title LIKE each word): a
                        // page matches when every word is in its URL or every word is in its
                        // title.
                        sql += ")";

                        sql += " ORDER BY lastaccess DESC";

                        cmd.CommandText = sql;

                        SqlDataReader dr = cmd.ExecuteReader();

                        int count = 0;
                        try
                        {
                            MagicFileType mft = new MagicFileType();

                            while (dr.Read())
                            {
                                count++;
                                if (count > 10)
                                {
                                    count = 0;
                                }

                                if (worker.CancellationPending == true)
                                {
                                    e.Cancel = true;
                                    break;
                                }
                                else
                                {
                                    worker.ReportProgress(count * 10);
                                }

                                // URL and Title fill the same Path and Description fields the file
                                // searches use.
                                mft.Path = dr["URL"].ToString();
                                mft.Time = dr["LastAccess"].ToString();
                                mft.Description = dr["Title"].ToString();
                                mft.Type = "web";
                                pathArray.Add(mft);
                            }
                        }

                        catch (Exception excp)
                        {
                            string message = excp.Message;
                            ret = false;
                        }

                        finally
                        {
                            if (dr != null)
                            {
                                dr.Close();
                            }

                            if (cmd != null)
                            {
                                cmd.Dispose();
                            }
                        }
                    }
                }

                catch (Exception DBExc)
                {
                    ret = false;
                    MessageBox.Show(DBExc.Message + "Failed to load files to Magic Folder.");
                }

                finally
                {
                    if (cnn != null)
                    {
                        if (cnn.State != System.Data.ConnectionState.Closed)
                        {
                            cnn.Close();
                        }
                    }
                }
            }

            if (ret == true)
            {
                return pathArray;
            }

            return null;
        }

        /// <summary>
        /// Same as SearchFilesInDatabase over FolderTable, labelling the results "folder".
        /// </summary>
        public ArrayList SearchFoldersInDatabase(string s, BackgroundWorker worker, DoWorkEventArgs e)
        {
            bool ret = true;
            ArrayList pathArray = new ArrayList();
            string[] str = null;
            if ((s == null) || (s == ""))
            {
                ret = false;
            }
            else
            {
                ret = true;
                str = s.Split(' ');
                if ((str == null) || (str[0] == "") || (str[0] == null))
                {
                    ret = false;
                }
            }

            if (MagicFolder.connectionString == "" || MagicFolder.connectionString == null)
            {
                return null;
            }

            using (SqlConnection cnn = new SqlConnection(MagicFolder.connectionString))
            {
                if (cnn == null)
                {
                    return null;
                }

                try
                {
                    int i;
                    for (i = 0; i < 10; i++)
                    {
                        if (cnn.State == System.Data.ConnectionState.Closed)
                        {
                            cnn.Open();
                        }
                        else if (cnn.State == System.Data.ConnectionState.Open || cnn.State == System.Data.ConnectionState.Connecting)
                        {
                            break;
                        }

                        Thread.Sleep(200);
                    }

                    SqlCommand cmd = cnn.CreateCommand();
                    cmd.Connection = cnn;

                    if (ret == true)
                    {
                        string sql = "SELECT TOP 500 Path, Description, LastAccess FROM FolderTable WHERE ";
                        int termIndex = 0;
                        foreach (string term in str)
                        {
                            if ((term != null) && (term != ""))
                            {
                                string termParam = "@pTerm" + termIndex;
                                // Each word again becomes its own %-wrapped parameter, ANDed
                                // against the folder's Path.
                                cmd.Parameters.AddWithValue(termParam, "%" + term + "%");
                                if (termIndex == 0)
                                {
                                    sql += "Path" + " LIKE " + termParam;
                                }
                                else
                                {
                                    sql += " AND" + " Path" + " LIKE " + termParam;
                                }

                                termIndex++;
                            }
                        }

                        sql += " ORDER BY lastaccess DESC";
                        cmd.CommandText = sql;

                        SqlDataReader dr = cmd.ExecuteReader();

                        try
                        {
                            MagicFileType mft = new MagicFileType();
                            int count = 0;
                            while (dr.Read())
                            {
                                count++;
                                if (count > 10)
                                {
                                    count = 0;
                                }

                                if (worker.CancellationPending == true)
                                {
                                    e.Cancel = true;
                                    break;
                                }
                                else
                                {
                                    worker.ReportProgress(count * 10);
                                }

                                mft.Path = dr["Path"].ToString();
                                mft.Time = dr["LastAccess"].ToString();
                                mft.Description = dr["Description"].ToString();
                                mft.Type = "folder";
                                pathArray.Add(mft);
                            }
                        }

                        catch (Exception excp)
                        {
                            string message = excp.Message;
                            ret = false;
                        }

                        finally
                        {
                            if (dr != null)
                            {
                                dr.Close();
                            }

                            if (cmd != null)
                            {
                                cmd.Dispose();
                            }
                        }
                    }
                }

                catch (Exception DBExc)
                {
                    ret = false;
                    MessageBox.Show(DBExc.Message + "Failed to load files to Magic Folder.");
                }

                finally
                {
                    if (cnn != null)
                    {
                        if (cnn.State != System.Data.ConnectionState.Closed)
                        {
                            cnn.Close();
                        }
                    }
                }
            }

            if (ret == true)
            {
                return pathArray;
            }

            return null;
        }

        /// <summary>
        /// Returns every FileTable row whose path starts with s, with no row limit, no LastAccess
        /// value and no progress reporting. Only an empty s is rejected, so a relative prefix is
        /// accepted here; an empty s, a missing connection string or an error gives null.
        /// </summary>
        public ArrayList SearchFoldersAndSubFoldersInDatabase(string s)
        {
            bool ret = true;
            ArrayList pathArray = new ArrayList();
            if ((s == null) || (s == ""))
            {
                ret = false;
            }
            else
            {
                ret = true;
            }

            if (MagicFolder.connectionString == "" || MagicFolder.connectionString == null)
            {
                return null;
            }

            using (SqlConnection cnn = new SqlConnection(MagicFolder.connectionString))
            {
                if (cnn == null)
                {
                    return null;
                }

                try
                {
                    int i;
                    for (i = 0; i < 10; i++)
                    {
                        if (cnn.State == System.Data.ConnectionState.Closed)
                        {
                            cnn.Open();
                        }
                        else if (cnn.State == System.Data.ConnectionState.Open || cnn.State == System.Data.ConnectionState.Connecting)
                        {
                            break;
                        }

                        Thread.Sleep(200);
                    }

                    SqlCommand cmd = cnn.CreateCommand();
                    cmd.Connection = cnn;

                    if (ret == true)
                    {
                        string sql = "SELECT Path, Description FROM FileTable WHERE ";
                        sql += "Path" + " LIKE @pPath";
                        // s is a raw LIKE prefix; only a trailing separator limits it to the
                        // folder's own contents.
                        cmd.Parameters.AddWithValue("@pPath", s + "%");

                        // Descending order puts longer paths under a shared prefix ahead of the
                        // shorter one: "C:\a\b" comes before "C:\a".
                        sql += " ORDER BY Path DESC";

                        cmd.CommandText = sql;

                        SqlDataReader dr = cmd.ExecuteReader();

                        try
                        {
                            MagicFileType mft = new MagicFileType();

                            while (dr.Read())
                            {
                                mft.Path = dr["Path"].ToString();
                                mft.Description = dr["Description"].ToString();
                                mft.Type = "file";
                                pathArray.Add(mft);
                            }
                        }

                        catch (Exception excp)
                        {
                            string message = excp.Message;
                            ret = false;
                        }

                        finally
                        {
                            if (dr != null)
                            {
                                dr.Close();
                            }

                            if (cmd != null)
                            {
                                cmd.Dispose();
                            }
                        }
                    }
                }

                catch (Exception DBExc)
                {
                    ret = false;
                    MessageBox.Show(DBExc.Message + "Failed to load files to Magic Folder.");
                }

                finally
                {
                    if (cnn != null)
                    {
                        if (cnn.State != System.Data.ConnectionState.Closed)
                        {
                            cnn.Close();
                        }
                    }
                }
            }

            if (ret == true)
            {
                return pathArray;
            }

            return null;
        }

        /// <summary>
        /// Queues a URI with only a path; the list is created on first use and the URI methods pick
        /// entries up in the order added.
        /// </summary>
        public void AddUri(string path)
        {
            if (this.uris_ == null)
            {
                this.uris_ = new ArrayList();
            }

            this.uris_.Add(new MagicFolderUri(path));
        }

        /// <summary>
        /// The title becomes the stored Description or TITLE, and RenameUriToDatabase falls back to
        /// the path when it is empty.
        /// </summary>
        public void AddUri(string path, string title)
        {
            if (this.uris_ == null)
            {
                this.uris_ = new ArrayList();
            }

            this.uris_.Add(new MagicFolderUri(path, title));
        }

        /// <summary>
        /// oldpath is the value RenameUriToDatabase matches stored rows against, and path is what
        /// those rows are renamed to.
        /// </summary>
        public void AddUri(string path, string title, string oldpath)
        {
            if (this.uris_ == null)
            {
                this.uris_ = new ArrayList();
            }

            this.uris_.Add(new MagicFolderUri(path, title, oldpath));
        }

        /// <summary>
        /// Static and independent of any instance: it reads a connection string for stype through
        /// ConnectionString.getString and lists every user except UserID 0. It returns null when
        /// getting the string throws, or when opening or reading fails.
        /// </summary>
        public static ArrayList getAccountList(sqlTypes stype)
        {
            // This local hides the static field of the same name, so the method neither reads nor
            // changes MagicFolder.connectionString.
            string connectionString = null;
            try
            {
                connectionString = ConnectionString.getString(stype);
            }
            catch
            {
                return null;
            }

            // An empty string only shows a message; the Open that follows then throws and the
            // catch returns null.
            if (connectionString == null || connectionString == "")
            {
                MessageBox.Show("Failed to connect to database engine type: 'VistaDB'. Please try a different database engine type.");
            }

            SqlConnection cnn = null;

            ArrayList accountList = new ArrayList();
            bool ret = true;
            using (cnn = new SqlConnection(connectionString))
            {
                if (cnn == null)
                {
                    return null;
                }

                SqlCommand cmd = cnn.CreateCommand();

                string SQL = "SELECT UserID, Email, FirstName, LastName FROM UserTable WHERE NOT (UserID=0)";
                try
                {
                    int i = 0;
                    // Same opening loop as the instance methods, pausing 500 ms per pass.
                    for (i = 0; i < 10; i++)
                    {
                        if (cnn.State == System.Data.ConnectionState.Closed)
                        {
                            cnn.Open();
                        }
                        else if (cnn.State == System.Data.ConnectionState.Open || cnn.State == System.Data.ConnectionState.Connecting)
                        {
                            break;
                        }

                        Thread.Sleep(500);
                    }

                    cmd.CommandText = SQL;
                    SqlDataReader dr = cmd.ExecuteReader();

                    try
                    {
                        while (dr.Read())
                        {
                            // Each entry is one display string: Email, two spaces, then "(ID", the
                            // UserID, ": ", first name, a space, last name and ")".
                            string account = dr["Email"].ToString() + "  (ID" + dr["UserID"].ToString() + ": " + dr["FirstName"].ToString() + " " + dr["LastName"].ToString() + ")";
                            accountList.Add(account);
                        }
                    }

                    catch (Exception excp)
                    {
                        string message = excp.Message;
                        // A read error ends the list and makes the method return null, without any
                        // message.
                        ret = false;
                    }

                    finally
                    {
                        if (dr != null)
                        {
                            dr.Close();
                        }
                    }
                }

                catch (Exception DBExc)
                {
                    ret = false;
                    // Connection or command errors are shown in a message box and the method
                    // returns null.
                    MessageBox.Show(DBExc.Message + "Error: #VindoewsImport-080311");
                }

                finally
                {
                    if (cnn != null)
                    {
                        if (cnn.State != System.Data.ConnectionState.Closed)
                        {
                            cnn.Close();
                        }

                        if (cmd != null)
                        {
                            cmd.Dispose();
                        }
                    }
                }
            }

            if (ret == true)
            {
                return accountList;
            }

            return null;
        }
    }
}
