// 008 (assembly MagicFolderCreator) compiles this file too, with SQLCLIENT defined.
#if SQLCLIENT
namespace MagicFolderCreator
#else
namespace MagicFolderCreator_VistaDB
#endif
{
	/// <summary>
	/// The log the database classes write to when one is set
	/// </summary>
	public class DBConnection
	{
		/// <summary>
		/// Null (no log) unless a caller sets it
		/// </summary>
		public static Logger dbLog;
	}
}
