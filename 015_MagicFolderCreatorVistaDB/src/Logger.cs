using System.IO;
using System;

// 008 (assembly MagicFolderCreator) compiles this file too, with SQLCLIENT defined.
#if SQLCLIENT
namespace MagicFolderCreator
#else
namespace MagicFolderCreator_VistaDB
#endif
{
	/// <summary>
	/// Class that wrap a log objet
	/// </summary>
	public class Logger
	{
		/// <summary>
		/// The text file that is written to
		/// </summary>
		private StreamWriter log_;

		/// <summary>
		/// Initialize a new Logger type
		/// </summary>
		public Logger()
		{
			// Uses a 12-hour clock with no AM/PM, so runs twelve hours apart in the same second
			// produce the same file name.
			string file = "MagicFolderCreator_" + DateTime.Now.ToString("yyyy_MM_dd_hh_mm_ss") + ".txt";
			// Relative file name, so the log is written in the current working directory.
			this.log_ = new StreamWriter(file);
		}

		/// <summary>
		/// Write a message to the log
		/// </summary>
		/// <param name="logMessage">The message to log</param>
		public void Write(string logMessage)
		{
			this.log_.WriteLine(logMessage);
		}

		/// <summary>
		/// Close the Log to any further write operation
		/// </summary>
		public void Close()
		{
			this.log_.Close();
		}
	}
}
