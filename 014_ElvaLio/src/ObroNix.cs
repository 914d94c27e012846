using System;
using System.Windows.Forms;

namespace ElvaLio
{
	public class RemotingClass
	{
		/// <summary>
		/// Each program listens on its own fixed port, so two programs sharing a number would
		/// collide when registering channels.
		/// </summary>
		public static int NoteRemotingPort = 10124;
		public static int BrowserRemotingPort = 10125;
		public static int FileSyncRemotingPort = 10126;
		public static int LocalSQLAccountsRemotingPort = 10127;

		public RemotingClass(){}
	}
	public interface ObroNixInterface
	{
		//pop up the browser
		void popUp(bool refresh);
		//load urls and also bring up the browser
		bool depositFiles(string[] urls);
		//When you double click the app root in in Ralvavan Browser, the page loads its default.
		//If you double click some page other than root, the app can still try inquiry the app whether it
		//has overrided the default if user is visiting it for the first time. If yes, it responses and opens the new link
		//instead of the default link.
		void inquiry(string url);
	}

	/// <summary>
	/// A Remotable version of ObroNixInterface, the majority of object that remoting technology carries are
	/// created from this class.
	/// </summary>
	public class BrowserRemotable:MarshalByRefObject,ObroNixInterface
	{
		//When implemented by third party, underlying object must respond to this event
		public static event DepositFilesDelegate depositFilesDelegate;
		public delegate void DepositFilesDelegate(string[] urls);

		/// <summary>
		/// Returns false and shows a message box in the hosting process when no handler is
		/// registered. Otherwise it returns true once the handler has run.
		/// </summary>
		public bool depositFiles(string[] urls)
		{
			// The event is static, so this check covers all instances at once.
			if(depositFilesDelegate != null)
			{
				depositFilesDelegate(urls);
			}
			else
			{
				MessageBox.Show("Failed to load your file/web links becasue the delegate is null. Error#BrowserRemotable: 08002061125");
				return false;
			}

			return true;
		}

		//When implemented by third party, underlying object must respond to this event
		public static event BrowserPopUpDelegate browserPopUp;
		public delegate void BrowserPopUpDelegate(bool refresh);
		//pop up the browser
		public void popUp(bool refresh)
		{
			// Unlike depositFiles, this has no null check and throws when no handler is
			// registered.
			browserPopUp(refresh);
		}

		//When implemented by third party, underlying object must respond to this event
		public static event BrowserInquiryDelegate inquiryEvent;
		public delegate void BrowserInquiryDelegate(string url);
		public void inquiry(string url)
		{
			// Throws NullReferenceException when no handler is registered.
			inquiryEvent(url);
		}

		public BrowserRemotable()
		{}
	}
}
