// 008 (assembly MagicFolderCreator) compiles this file too, with SQLCLIENT defined.
#if SQLCLIENT
namespace MagicFolderCreator
#else
namespace MagicFolderCreator_VistaDB
#endif
{
	/// <summary>
	/// One search result row. A struct: the searches fill one local and add it once per row.
	/// </summary>
	public struct MagicFileType
	{
		public string Path;
		public string Time;
		public string Description;
		/// <summary>
		/// "file", "folder" or "web"
		/// </summary>
		public string Type;
	}
}
