using System;
using System.Collections;
using System.IO;
using System.Xml;

namespace SystemTrayIcon
{
	/// <summary>
	/// The tray program's own settings: the server list (URL -> nickname), the current server and
	/// whether the list pops up after a restart. They are kept in one XML file, fileName, beside the
	/// File Sync settings in %Personal%\Ralvavan Saved Files\Personal Settings\.
	/// </summary>
	public static class UserSetting
	{
		public static string fileName = Path.Combine(Path.Combine(Path.Combine(
			Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Ralvavan Saved Files"), "Personal Settings"), "RALVAVAN Server List.xml");

		public static Hashtable servers = new Hashtable();
		public static string autoPopupServerList = "true";
		public static string CurrentServerName = "[not selected]";
		public static string CurrentServerURL = "";

		/// <summary>
		/// Reads the file back into the fields; with no file yet the fields keep their values.
		/// </summary>
		public static void loadSettingFromFile()
		{
			if (!File.Exists(fileName)) return;
			XmlDocument doc = new XmlDocument();
			doc.Load(fileName);
			XmlElement root = doc.DocumentElement;
			autoPopupServerList = root.GetAttribute("autoPopupServerList");
			CurrentServerName = root.GetAttribute("CurrentServerName");
			CurrentServerURL = root.GetAttribute("CurrentServerURL");
			servers = new Hashtable();
			foreach (XmlElement server in root.GetElementsByTagName("server"))
				servers[server.GetAttribute("url")] = server.GetAttribute("name");
		}

		public static void saveSettingToFile()
		{
			XmlDocument doc = new XmlDocument();
			XmlElement root = doc.CreateElement("ServerList");
			doc.AppendChild(root);
			root.SetAttribute("autoPopupServerList", autoPopupServerList);
			root.SetAttribute("CurrentServerName", CurrentServerName);
			root.SetAttribute("CurrentServerURL", CurrentServerURL);
			foreach (DictionaryEntry en in servers)
			{
				XmlElement server = doc.CreateElement("server");
				server.SetAttribute("url", en.Key.ToString());
				server.SetAttribute("name", en.Value.ToString());
				root.AppendChild(server);
			}
			Directory.CreateDirectory(Path.GetDirectoryName(fileName));
			doc.Save(fileName);
		}
	}
}
