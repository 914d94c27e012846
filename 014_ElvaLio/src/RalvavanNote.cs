using System;
using System.Windows.Forms;

namespace ElvaLio
{
	public interface RalvavanNoteInterface
	{
		bool loadNotePage(String url);
		void exit();
	}

	/// <summary>
	/// A Remotable version of RalvavanNoteInterface, the majority of object that remoting technology carries are
	/// created from this class.
	/// </summary>
	public class NoteRemotable:MarshalByRefObject, RalvavanNoteInterface
	{
		public static event LoadNoteDelegate loadNote;
		public delegate void LoadNoteDelegate(string url);

		public static event NoteExitDelegate killNote;
		public delegate void NoteExitDelegate();

		public NoteRemotable()
		{}

		/// <summary>
		/// Returns false and shows a message box in the note process when no handler is registered.
		/// The caller only sees the false.
		/// </summary>
		public bool loadNotePage(string url)
		{
			if(loadNote != null)
			{
				loadNote(url);
			}
			else
			{
				MessageBox.Show("Failed to load your requested note page becasue the delegate is null. Error#NoteRemotable: 0801231145");
				return false;
			}

			return true;
		}

		public void exit()
		{
			// Unlike loadNotePage, this has no null check and throws when no handler is
			// registered.
			killNote();
		}
	}


}
