/*
 * Drives the tray form's handlers by reflection and checks the list view, the saved server file,
 * the registry values and any child processes. The expected servers come from the engine file
 * named by ENUMDB_SETTINGS. TrayHost records the text of each message box in messages and clicks
 * the button named by answer.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Ralvavan.Config;
using Ralvavan.SQL;
using Xunit;

namespace SystemTrayIcon.Tests
{
	/// <summary>
	/// The jobs of the tray program through Form_Main, against the EnumDb stand-in ($ENUMDB_SETTINGS
	/// lists its engines) and the Cassini stand-in with the site folders laid out.
	/// </summary>
	public class TrayTests : TrayHost
	{
		/// <summary>The engines the EnumDb stand-in reports: Engine, Prefix, Site, Connection.</summary>
		static List<string[]> Engines()
		{
			// Skips blank lines and lines starting with #, and splits the rest on | into at most
			// four fields, so a connection string keeps any | of its own.
			List<string[]> engines = new List<string[]>();
			foreach (string line in File.ReadAllLines(Environment.GetEnvironmentVariable("ENUMDB_SETTINGS")))
				if (line.Trim() != "" && !line.StartsWith("#")) engines.Add(line.Split(new[] { '|' }, 4));
			return engines;
		}

		Dictionary<string, ListViewItem> Items()
		{
			Dictionary<string, ListViewItem> items = new Dictionary<string, ListViewItem>();
			// Items are keyed by their Tag, the server URL. Lookups lowercase the URL because the
			// list stores it that way.
			foreach (ListViewItem i in Field<ListView>("listView1").Items) items[i.Tag.ToString()] = i;
			return items;
		}

		[Fact]
		public void Load_lists_the_local_servers_of_the_service_and_the_online_album()
		{
			NewForm().Show();

			Dictionary<string, ListViewItem> items = Items();
			foreach (string[] e in Engines())
				Assert.Equal("Local: On this computer-" + e[0], items[e[2].ToLower()].Text);
			Assert.Equal("Online: RALVAVAN Fun Album", items["http://photoalbum.example/"].Text);
			// One item for each engine plus the online album. The list is then reloaded from the
			// file to show that each entry was saved.
			Assert.Equal(Engines().Count + 1, items.Count);
			UserSetting.servers = new System.Collections.Hashtable();
			UserSetting.loadSettingFromFile();
			Assert.Equal(items.Count, UserSetting.servers.Count);
		}

		[Fact]
		public void Connect_writes_the_location_under_the_key_of_the_chosen_servers_engine()
		{
			string[] chosen = Engines()[0];
			sqlTypes engine = Names.stringToSqlTypes(chosen[0]);
			// Makes a different engine current and gives it its own location. Connect must write
			// only under the chosen engine's key and leave this value as it was.
			string before = engine == sqlTypes.sql2000 ? "sql2005" : "sql2000";
			Registry2.currentServerType = Names.stringToSqlTypes(before);
			Registry2.SetValue(Key + "\\" + before, "ServerLocation", "http://before/admin/");
			NewForm().Show();

			Items()[chosen[2].ToLower()].Selected = true;
			Call("button_connect_Click");

			// The stored location is the site URL, lowercased, with admin/ added to the end.
			Assert.Equal(chosen[2].ToLower() + "admin/", Raw(Key + "\\" + chosen[0].ToLower(), "ServerLocation"));
			Assert.Equal(chosen[0].ToLower(), Raw(Key, "CurrentServerType"));
			Assert.Equal("http://before/admin/", Raw(Key + "\\" + before, "ServerLocation"));
			Assert.Equal("Local: On this computer-" + chosen[0], Field<Label>("label_currentServer").Text);
			Assert.True(Field<Form>("form_browser").Visible);
		}

		[Fact]
		public void A_server_added_by_a_URL_with_capitals_can_be_renamed_and_removed()
		{
			NewForm().Show();
			Field<TextBox>("textBox_serverName").Text = "My host";
			Field<TextBox>("textBox_serverURL").Text = "ftp://MyHost/";
			// The ftp address is refused with a message box, and no server is added.
			Call("button2_Click");
			Assert.Contains("The server address is not a valid URL.", messages);
			Assert.False(UserSetting.servers.ContainsValue("My host"));

			Field<TextBox>("textBox_serverURL").Text = "http://MyHost:8080/";
			Call("button2_Click");
			ListViewItem item = Items()["http://myhost:8080/"];
			Assert.Equal("My host", item.Text);

			item.Selected = true;
			// Renames the item by calling the label-edit handler with the item's index and the new
			// text.
			Call("listView1_AfterLabelEdit", form, new LabelEditEventArgs(item.Index, "Renamed host"));
			Assert.Equal("Renamed host", UserSetting.servers["http://myhost:8080/"]);

			Call("button_RemoveServer_Click");
			Assert.False(Items().ContainsKey("http://myhost:8080/"));
			// Reloading from the file shows that the removal was saved and not only shown in the
			// list.
			UserSetting.loadSettingFromFile();
			Assert.False(UserSetting.servers.ContainsKey("http://myhost:8080/"));
		}

		[Fact]
		public void A_local_server_renamed_by_its_URL_keeps_the_name_and_the_other_local_servers_stay()
		{
			NewForm().Show();
			string[] renamed = Engines()[0];
			Field<TextBox>("textBox_serverName").Text = "My server";
			// Adding a local site's URL again under a new name renames that one entry, and no
			// error box appears.
			Field<TextBox>("textBox_serverURL").Text = renamed[2];
			Call("button2_Click");

			Assert.DoesNotContain(messages, m => m.StartsWith("Error"));
			Dictionary<string, ListViewItem> items = Items();
			Assert.Equal("My server", items[renamed[2].ToLower()].Text);
			foreach (string[] e in Engines().Skip(1))
				Assert.Equal("Local: On this computer-" + e[0], items[e[2].ToLower()].Text);
		}

		[Fact]
		public void Clearing_the_selection_leaves_the_notebook_and_choosing_a_server_warns_once()
		{
			// Points the client location at the test output folder, where the menu item is
			// expected to find the notebook program.
			Registry2.clientLocation = AppDomain.CurrentDomain.BaseDirectory.TrimEnd('/') + "/";
			NewForm().Show();
			// Records the ids of notebooks that are already running, so that only the one this
			// test starts is tracked and killed.
			int[] others = Running("RalvavanNote").Select(p => p.Id).ToArray();
			Call("toolStripMenuItem1_notebook_Click");
			int note = 0;
			Assert.True(WaitFor(() => (note = Running("RalvavanNote").Select(p => p.Id).FirstOrDefault(id => !others.Contains(id))) != 0));
			try
			{
				// With nothing selected, the handler must leave the notebook running.
				Call("listView1_SelectedIndexChanged");
				Assert.Contains(note, Running("RalvavanNote").Select(p => p.Id));

				Items()[Engines()[0][2].ToLower()].Selected = true;
				Assert.True(WaitFor(() => !Running("RalvavanNote").Any(p => p.Id == note)));
				// Choosing a server ends the notebook and shows the switching warning exactly
				// once.
				Assert.Single(messages, m => m.StartsWith("RALVAVAN is switching"));
			}
			finally
			{
				// Runs even when an assert fails, and kills only the notebook this test started.
				foreach (Process p in Running("RalvavanNote")) if (p.Id == note) p.Kill();
			}
		}

		[Fact]
		public void Quit_from_the_menu_ends_the_notebook_started_from_the_menu()
		{
			Registry2.clientLocation = AppDomain.CurrentDomain.BaseDirectory.TrimEnd('/') + "/";
			NewForm();
			Call("toolStripMenuItem1_notebook_Click");
			Assert.True(WaitFor(() => Running("RalvavanNote").Length == 1));

			// AnswerBoxes now clicks Yes on the quit confirmation.
			answer = "Yes";
			Call("quitToolStripMenuItem_Click");
			// Application.Exit leaves a quit message for this thread's next message loop: taken here.
			Application.DoEvents();
			Assert.True(WaitFor(() => Running("RalvavanNote").Length == 0));
		}

		[Fact]
		public void Quit_argument_ends_a_running_browser_process()
		{
			string browser = Path.Combine(temp, "ObroNix.exe");
			// A copy of the notebook executable under the browser's name gives a process that the
			// quit argument must end.
			File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ralvavannote.exe"), browser);
			Process p = Process.Start(browser);
			try
			{
				Assert.True(WaitFor(() => Running("ObroNix").Length == 1));

				// Main is static, so Invoke ignores form; the array holds the single string[]
				// argument.
				Call("Main", new object[] { new[] { "quit" } });

				Assert.True(p.WaitForExit(10000));
			}
			finally
			{
				if (!p.HasExited) p.Kill();
			}
		}
	}
}
