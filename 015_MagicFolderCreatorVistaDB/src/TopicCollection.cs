using System.Collections;
using System.Text;

// 008 (assembly MagicFolderCreator) compiles this file too, with SQLCLIENT defined.
#if SQLCLIENT
namespace MagicFolderCreator
#else
namespace MagicFolderCreator_VistaDB
#endif
{
	/// <summary>
	/// Represent a collection of Topic objects
	/// </summary>
	internal class TopicCollection : CollectionBase
	{
		/// <summary>
		/// Return the element at the given index
		/// </summary>
		public Topic this[int index]
		{
			get
			{
				return (Topic) this.List[index];
			}
		}

		/// <summary>
		/// Add a Topic to the collection
		/// </summary>
		/// <param name="value">The object to add</param>
		/// <returns>The index that was assigned to the added object</returns>
		public int Add(Topic value)
		{
			// Null topics are accepted here, unlike KeywordCollection.Add.
			return this.List.Add(value);
		}

		/// <summary>
		/// Represents the collection as an SQL Server compatible set
		/// </summary>
		/// <returns>A Set string with the following format (7,37,83)</returns>
		public override string ToString()
		{
			// An empty collection yields "(NULL)" so a SQL IN test matches nothing.
			string str = "(NULL)";
			if (this.Count > 0) 
			{
				StringBuilder sb = new StringBuilder("(");
				for(int i=0; i < this.Count; i++) 
				{
					// Unsaved topics have a null id, which appends nothing and leaves an empty
					// entry such as "(7,,83)".
					sb.AppendFormat(i == 0 ? "{0}" : ",{0}", ((Topic)this.List[i]).ID);
				}
				sb.Append(")");
				str = sb.ToString();
			}
			return str;
		}
	}
}
