using System;
using System.Text;
using VistaDB;
using VistaDB.Provider;

namespace MagicFolderCreator_VistaDB
{
	/// <summary>
	/// Represent a Topic role as defined in Mocate database
	/// </summary>
	internal class Topic
	{
		/// <summary>
		/// The GlobalID type under which topics are saved
		/// </summary>
		public const string DBType = "3";
		/// <summary>
		/// The list of Keywords for Topic
		/// </summary>
		private KeywordCollection keywords_;
		/// <summary>
		/// The id of the topic saved in DB
		/// </summary>
		private string id_;
		/// <summary>
		/// Return the collection of keywords stored for the topic
		/// </summary>
		public KeywordCollection Keywords
		{
			get
			{
				return this.keywords_;
			}
		}
		/// <summary>
		/// Return the value of the topic
		/// </summary>
		public string Value
		{
			get
			{
				StringBuilder sb = new StringBuilder();
				for(int i = 0; i < this.keywords_.Count; i++) 
				{
					sb.AppendFormat(i==0 ? "{0}" : " {0}", this.keywords_[i].Value);
				}
				return sb.ToString();
			}
		}
		/// <summary>
		/// The ID of the Topic saved in DB
		/// </summary>
		public string ID
		{
			get
			{
				return this.id_;
			}
		}

		/// <summary>
		/// Intialized a Topic object with a resource string
		/// </summary>
		/// <param name="strTopic">The resource string</param>
		public Topic (string strTopic)
		{
			// For a null or empty topic string the keyword list stays null, so Keywords, Value and
			// Save will fail on it.
			if (strTopic != null && strTopic != "")
			{
				char[] splitChars = " \t".ToCharArray();
				// Repeated spaces or tabs produce empty pieces, which are skipped, so "a  b" gives
				// two keywords.
				string[] strkeywords = strTopic.Split(splitChars);
				this.keywords_ = new KeywordCollection();
				for (int i = 0; i < strkeywords.Length; i++)
				{
					string value = strkeywords[i];
					if (value != null && value != "")
						this.keywords_.Add(new Keyword(value));
				}
			}
		}

		/// <summary>
		/// Save the current Topic to the DB and populate the ID property
		/// </summary>
		/// <param name="command">The DBCommand object to save with</param>
		public void Save(VistaDBCommand command)
		{
			try
			{
				// Every keyword needs an id before the match query, since the query is built from
				// those ids.
				foreach(Keyword keyword in this.keywords_)
					keyword.Save(command);
				StringBuilder strQuery = new StringBuilder();
				strQuery.Append("\t\t    SELECT\tGlobalID FROM ");
				strQuery.Append("\t\t    (                                                       ");
				strQuery.Append("\t\t        SELECT\tGlobalID, COUNT(*) As Cnt FROM dbo.Keystring");
				// Keyword ids and positions are written straight into the SQL text, not passed as
				// parameters.
				strQuery.AppendFormat("\t    WHERE\t(CAST(KeywordID AS NVARCHAR(25)) + '-' + CAST(seq AS NVARCHAR(25))) IN {0}", this.keywords_.ToString());
				strQuery.Append("\t            GROUP BY GlobalID");
				// A GlobalID matches only when all keywords hit, in the same order, and it has no
				// keyword beyond these.
				strQuery.AppendFormat("   )   WHERE Cnt={0} AND GlobalID NOT IN (SELECT GlobalID FROM Keystring WHERE Seq > Cnt)", this.keywords_.Count.ToString());
				command.CommandText = strQuery.ToString();
				VistaDBParameter p = new VistaDBParameter();

				VistaDBDataReader rdr = command.ExecuteReader();
				// Only the first matching GlobalID is used; the reader is closed before the next
				// command runs on this connection.
				while (rdr.Read())
				{
					this.id_ = rdr.GetValue(0).ToString();
					break;
				}
				rdr.Close();

				// No match found, so a new GlobalID row of type Topic.DBType is created.
				if (this.id_ == "" || this.id_ == null) //We did not found any matching topics
				{
					command.CommandText = @"INSERT INTO GlobalID(Type, LastAccess) VALUES(@pType, GETDATE())  ; select @@Identity";
					p = command.Parameters.Add("@pType", VistaDBType.VarChar);
					p.Direction = System.Data.ParameterDirection.Input;
					p.Value = Topic.DBType;
					object obj1 = command.ExecuteScalar();
					if (obj1 != null)
						this.id_ = obj1.ToString();
					else
						this.id_ = "0";

				}
				// The existence check makes re-saving a topic add no duplicate links.
				command.CommandText = "\tIF NOT EXISTS(SELECT 1 FROM KeyString WHERE GlobalID=@pGlobalID AND  KeywordID=@pKeywordID AND Seq=@pSeq)\t\tINSERT INTO Keystring(GlobalID, KeywordID, Seq) VALUES (@pGlobalID, @pKeywordID, @pSeq)";

				p = command.Parameters.Add("@pGlobalID", VistaDBType.Int);
				p.Direction = System.Data.ParameterDirection.Input;

				p = command.Parameters.Add("@pKeywordID", VistaDBType.Int);
				p.Direction = System.Data.ParameterDirection.Input;

				p = command.Parameters.Add("@pSeq", VistaDBType.Int);
				p.Direction = System.Data.ParameterDirection.Input;

				for (int i = 0; i < this.keywords_.Count; i++)
				{
					command.Parameters["@pGlobalID"].Value = this.id_;
					command.Parameters["@pKeywordID"].Value = this.keywords_[i].ID;
					// Sequence is 1-based, matching the positions used in
					// KeywordCollection.ToString.
					command.Parameters["@pSeq"].Value = (i+1).ToString();
					command.ExecuteNonQuery();
				}
			}
			catch (Exception ex)
			{
				// On any failure the id is reset to null before the error is logged and rethrown.
				this.id_ = null;
				if (DBConnection.dbLog != null)
					DBConnection.dbLog.Write("Topic.Save():\t" + ex.Message);
				throw ex;
			}
			finally
			{
				command.Parameters.Clear();
			}
		}
	}
}
