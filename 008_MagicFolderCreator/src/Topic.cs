namespace MagicFolderCreator
{
    using System;
    using System.Collections;
    using System.Data;
    using System.Data.SqlClient;
    using System.Text;

    /// <summary>
    /// A topic: a GlobalID row of type 3 whose keywords are kept in Keyword and, in their order, in
    /// Keystring. SqlClient twin of MagicFolderCreator_VistaDB.Topic.
    /// </summary>
    internal class Topic
    {
        /// <summary>
        /// The GlobalID type under which topics are saved.
        /// </summary>
        public const string DBType = "3";

        private ArrayList keywords_ = new ArrayList();

        private string id_;

        /// <summary>
        /// Splits the topic on spaces and tabs; empty pieces are skipped.
        /// </summary>
        public Topic(string strTopic)
        {
            if (strTopic != null)
            {
                foreach (string value in strTopic.Split(" \t".ToCharArray()))
                {
                    if (value != "")
                    {
                        this.keywords_.Add(value);
                    }
                }
            }
        }

        /// <summary>
        /// The keywords joined by single spaces.
        /// </summary>
        public string Value
        {
            get
            {
                return string.Join(" ", (string[])this.keywords_.ToArray(typeof(string)));
            }
        }

        /// <summary>
        /// The GlobalID of the topic, set by Save; null after a failed Save.
        /// </summary>
        public string ID
        {
            get
            {
                return this.id_;
            }
        }

        /// <summary>
        /// Saves the keywords and the topic on the caller's command, so inside its transaction. A
        /// stored topic is reused only when its keywords are exactly these, in this order.
        /// </summary>
        public void Save(SqlCommand command)
        {
            try
            {
                // "KeywordID-Seq," for each keyword, Seq 1-based as in Keystring.
                StringBuilder wanted = new StringBuilder();
                int firstKeywordID = 0;
                for (int i = 0; i < this.keywords_.Count; i++)
                {
                    command.Parameters.Clear();
                    command.Parameters.Add("@pKeyword", SqlDbType.NVarChar, 255).Value = this.keywords_[i];
                    command.CommandText = "SELECT KeywordID FROM Keyword WHERE Keyword=@pKeyword";
                    object obj = command.ExecuteScalar();
                    if (obj == null)
                    {
                        command.CommandText = "INSERT INTO Keyword(Keyword) VALUES (@pKeyword) SELECT SCOPE_IDENTITY()";
                        obj = command.ExecuteScalar();
                    }

                    int keywordID = Convert.ToInt32(obj);
                    if (i == 0)
                    {
                        firstKeywordID = keywordID;
                    }

                    wanted.AppendFormat("{0}-{1},", keywordID, i + 1);
                }

                // The stored topics that start with the first keyword, each read whole; the reader is
                // closed before the next command runs on this connection.
                command.Parameters.Clear();
                command.Parameters.Add("@pKeywordID", SqlDbType.Int).Value = firstKeywordID;
                command.CommandText = "SELECT GlobalID, KeywordID, Seq FROM Keystring WHERE GlobalID IN (SELECT GlobalID FROM Keystring WHERE KeywordID=@pKeywordID AND Seq=1) ORDER BY GlobalID, Seq";
                Hashtable stored = new Hashtable();
                ArrayList order = new ArrayList();
                using (SqlDataReader dr = command.ExecuteReader())
                {
                    while (dr.Read())
                    {
                        string globalID = dr["GlobalID"].ToString();
                        if (!stored.ContainsKey(globalID))
                        {
                            stored[globalID] = new StringBuilder();
                            order.Add(globalID);
                        }

                        ((StringBuilder)stored[globalID]).AppendFormat("{0}-{1},", dr["KeywordID"], dr["Seq"]);
                    }
                }

                this.id_ = null;
                foreach (string globalID in order)
                {
                    if (stored[globalID].ToString() == wanted.ToString())
                    {
                        this.id_ = globalID;
                        break;
                    }
                }

                if (this.id_ == null)
                {
                    command.Parameters.Clear();
                    command.Parameters.Add("@pType", SqlDbType.TinyInt).Value = DBType;
                    command.CommandText = "INSERT INTO GlobalID(Type, LastAccess) VALUES (@pType, GETDATE()) SELECT SCOPE_IDENTITY()";
                    this.id_ = Convert.ToInt32(command.ExecuteScalar()).ToString();

                    command.Parameters.Clear();
                    command.Parameters.Add("@pGlobalID", SqlDbType.BigInt).Value = Convert.ToInt32(this.id_);
                    SqlParameter keywordParam = command.Parameters.Add("@pKeywordID", SqlDbType.Int);
                    SqlParameter seqParam = command.Parameters.Add("@pSeq", SqlDbType.Int);
                    command.CommandText = "INSERT INTO Keystring(GlobalID, KeywordID, Seq) VALUES (@pGlobalID, @pKeywordID, @pSeq)";
                    string[] pairs = wanted.ToString().TrimEnd(',').Split(',');
                    for (int i = 0; i < pairs.Length; i++)
                    {
                        keywordParam.Value = Convert.ToInt32(pairs[i].Split('-')[0]);
                        seqParam.Value = i + 1;
                        command.ExecuteNonQuery();
                    }
                }
            }
            catch (Exception ex)
            {
                this.id_ = null;
                if (DBConnection.dbLog != null)
                {
                    DBConnection.dbLog.Write("Topic.Save():\t" + ex.Message);
                }

                throw;
            }
            finally
            {
                command.Parameters.Clear();
            }
        }
    }
}
