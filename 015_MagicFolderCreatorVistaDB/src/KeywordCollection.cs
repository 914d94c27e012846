using System.Collections;
using System.Text;

namespace MagicFolderCreator_VistaDB
{
	/// <summary>
	/// Represent a collection of Keyword objects
	/// </summary>
	internal class KeywordCollection : CollectionBase
	{
		/// <summary>
		/// Return the element at the given index
		/// </summary>
		public Keyword this[int index]
		{
			get
			{
				return (Keyword) this.List[index];
			}
		}

		/// <summary>
		/// Add a Keyword to the collection
		/// </summary>
		/// <param name="value">The object to add</param>
		/// <returns>The index that was assigned to the added object, -1 if the object is null</returns>
		public int Add(Keyword value)
		{
			// Null items are refused and reported as -1 instead of being stored.
			if (value != null)
				return this.List.Add(value);
			else
				return -1;
		}

		/// <summary>
		/// Represents the collection as an SQL Server compatible set
		/// </summary>
		/// <returns>A Set string with the following format ('7-1','37-2','83-3')</returns>
		public override string ToString()
		{
			// An empty collection yields "(NULL)", so a SQL IN test against it matches no rows.
			string str = "(NULL)";
			if (this.Count > 0) 
			{
				StringBuilder sb = new StringBuilder("(");
				for(int i=0; i < this.Count; i++) 
				{
					// Each item is "KeywordID-position" with a 1-based position, e.g. ids 7 and 37
					// give ('7-1','37-2'); the query compares these against Keystring's KeywordID
					// and seq.
					sb.AppendFormat(i == 0 ? "'{0}-{1}'" : ",'{0}-{1}'", ((Keyword)this.List[i]).ID, i+1);
				}
				sb.Append(")");
				str = sb.ToString();
			}
			return str;
		}
	}
}
