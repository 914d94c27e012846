using System.Collections;

// 008 (assembly MagicFolderCreator) compiles this file too, with SQLCLIENT defined.
#if SQLCLIENT
namespace MagicFolderCreator
#else
namespace MagicFolderCreator_VistaDB
#endif
{
	/// <summary>
	/// The topics of a magic folder, keyed by their value
	/// </summary>
	internal class TopicDictionary : DictionaryBase
	{
		/// <summary>
		/// Return the topic stored under the given value
		/// </summary>
		public Topic this[string key]
		{
			get
			{
				return (Topic) this.Dictionary[key];
			}
		}

		/// <summary>
		/// The topic values
		/// </summary>
		public ICollection Keys
		{
			get
			{
				return this.Dictionary.Keys;
			}
		}

		/// <summary>
		/// Add a Topic under its value; a value already present throws
		/// </summary>
		public void Add(string key, Topic value)
		{
			this.Dictionary.Add(key, value);
		}

		/// <summary>
		/// Represents the topic ids as an SQL Server compatible set, as TopicCollection does
		/// </summary>
		/// <returns>A Set string with the following format (7,37,83)</returns>
		public override string ToString()
		{
			TopicCollection topics = new TopicCollection();
			foreach (Topic topic in this.Dictionary.Values)
				topics.Add(topic);
			return topics.ToString();
		}
	}
}
