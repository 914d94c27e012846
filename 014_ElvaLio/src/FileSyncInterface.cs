using System;

namespace ElvaLio
{
	public interface FileSyncInterface
	{
		//show, hide or toggle UI
		void showUI(bool yes);

		//exit fileSync
		void quit();
	}

	/// <summary>
	/// Handlers are static, so every remoted instance created by remoting forwards to the same
	/// handlers the host registered. Register them before clients connect.
	/// </summary>
	public class FileSyncRemotable:MarshalByRefObject, FileSyncInterface
	{
		//open up the app, or setting page, pop up yourself
		public static event ShowUIDelegate showUIEvent;
		public delegate void ShowUIDelegate(bool yes);

        //exit this app
		public static event QuitDelegate quitEvent;
		public delegate void QuitDelegate();

		public FileSyncRemotable()
		{}

		public void showUI(bool yes)
		{
			// Throws NullReferenceException when no handler is registered.
			showUIEvent(yes);
		}

		public void quit()
		{
			quitEvent();
		}

	}
}
