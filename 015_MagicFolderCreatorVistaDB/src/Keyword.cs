using System;
using VistaDB;
using VistaDB.Provider;

namespace MagicFolderCreator_VistaDB
{
	/// <summary>
	/// Represent a Keyword as defined in Mocate database
	/// </summary>
	internal class Keyword
	{
		/// <summary>
		/// The literall value
		/// </summary>
		private string value_;
		/// <summary>
		/// The id of the keyword saved in DB
		/// </summary>
		private string id_;
		/// <summary>
		/// Return the value of the keyword
		/// </summary>
		public string Value
		{
			get
			{
				return this.value_;
			}
		}
		/// <summary>
		/// The ID of the Keyword saved in DB
		/// </summary>
		public string ID
		{
			get
			{
				return this.id_;
			}
		}

		/// <summary>
		/// Intialized a Keyword object with a resource string
		/// </summary>
		/// <param name="strValue">The resource string</param>
		public Keyword (string strValue)
		{
			this.value_ = strValue;
		}

		/// <summary>
		/// Save the current Keyword to the DB and populate the ID property
		/// </summary>
		/// <param name="command">The DBCommand object to save with</param>
		public void Save(VistaDBCommand command)
		{
			try
			{
				// Looks the keyword up first so an existing value reuses its row; a new row is
				// inserted only when no match is found.
				command.CommandText = "SELECT KeywordID FROM Keyword WHERE Keyword.Keyword=@pKeyword";
				VistaDBParameter p = command.Parameters.Add("@pKeyword", VistaDBType.NVarChar, 255);
				p.Direction = System.Data.ParameterDirection.Input;
				p.Value = this.value_;
				VistaDBDataReader rdr = command.ExecuteReader();
				// An empty id marks "not found"; only the first row read is kept, even if
				// duplicates exist.
				this.id_ = string.Empty;
				while (rdr.Read())
				{
					this.id_ = rdr.GetValue(0).ToString();
					break;
				}
				rdr.Close();

				if (this.id_ == string.Empty)
				{
					command.Connection = command.Connection;
					// The insert reuses the same @pKeyword parameter, which is why the parameter
					// list is cleared only in the finally block.
					command.CommandText = @"INSERT INTO Keyword(Keyword) VALUES (@pKeyword); select @@Identity";
					p.Value = this.value_;
					object obj2 = command.ExecuteScalar();
					if (obj2 != null)
						this.id_ = obj2.ToString();
				}
			}
			catch (Exception ex)
			{
				// A null id after a failure tells callers the keyword has no saved row.
				this.id_ = null;
				if (DBConnection.dbLog != null)
					DBConnection.dbLog.Write("Keyword.Save():\t" + ex.Message);
				throw ex;
			}
			finally
			{
				// Clearing here leaves the shared command free of parameters for the next caller,
				// whether or not the save failed.
				command.Parameters.Clear();
			}
		}
	}
}
