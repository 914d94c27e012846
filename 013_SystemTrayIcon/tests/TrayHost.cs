using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using CassiniConfiguration;
using Microsoft.Win32;
using UltiDev.Cassini.Configuration;

namespace SystemTrayIcon.Tests
{
	/// <summary>
	/// What every test of the tray program needs: its own server list file in a temp folder, the
	/// registry values it touches put back afterwards (Mono's registry is shared by this user), the
	/// local sites registered with the Cassini stand-in (so that the start-up check passes), and
	/// message boxes answered instead of waiting for a click.
	/// </summary>
	public abstract class TrayHost : IDisposable
	{
		protected const string Key = @"Software\Ralvavan\PCSecretary";
		static readonly string[][] Touched = {
			new[] { Key, "CurrentServerType" }, new[] { Key, "ServerLocation" }, new[] { Key, "ClientLocation" },
			new[] { Key + @"\sql2000", "ServerLocation" }, new[] { Key + @"\sql2005", "ServerLocation" },
			new[] { Key + @"\vistadb", "ServerLocation" }, new[] { Key + @"\License", "FirstStart" } };
		readonly List<object> saved = new List<object>();
		readonly List<Guid> registered = new List<Guid>();
		protected readonly string temp = Path.Combine(Path.GetTempPath(), "tray-" + Guid.NewGuid().ToString("N"));
		protected readonly List<string> messages = new List<string>();
		protected string answer = "OK";
		protected Form_Main form;
		readonly System.Windows.Forms.Timer boxes = new System.Windows.Forms.Timer();

		protected TrayHost()
		{
			foreach (string[] v in Touched) saved.Add(Raw(v[0], v[1]));
			Directory.CreateDirectory(temp);
			UserSetting.fileName = Path.Combine(temp, "servers.xml");
			UserSetting.servers = new Hashtable();
			UserSetting.CurrentServerName = "[not selected]";
			UserSetting.CurrentServerURL = "";
			// The Cassini service answers nothing for a few seconds after a restart (another test's).
			WaitFor(delegate
			{
				try { CassiniRegister.ultiDevCassini_WebServices.GetApplicationPort(CassiniRegister._guid_sql2000); return true; }
				catch { return false; }
			});
			Metabase m = Metabase.Load();
			foreach (Guid g in new[] { CassiniRegister._guid_webServices, CassiniRegister._guid_sql2000, CassiniRegister._guid_sql2005, CassiniRegister._guid_vistaDB })
				if (m.FindApplication(g) == null)
				{
					Metabase.RegisterApplication(g, "test " + g, "", temp, "", false);
					registered.Add(g);
				}
			boxes.Interval = 100;
			boxes.Tick += delegate { AnswerBoxes(); };
			boxes.Start();
		}

		public virtual void Dispose()
		{
			boxes.Dispose();
			if (form != null)
			{
				Field<Form>("licenseform").Dispose();
				Field<Form>("form_browser").Dispose();
				form.Dispose();
			}
			for (int i = 0; i < Touched.Length; i++)
				using (RegistryKey k = Registry.CurrentUser.CreateSubKey(Touched[i][0]))
				{
					if (saved[i] == null) k.DeleteValue(Touched[i][1], false);
					else k.SetValue(Touched[i][1], saved[i]);
				}
			foreach (Guid g in registered) Metabase.UnregisterApplication(g);
			Directory.Delete(temp, true);
		}

		/// <summary>Message boxes run their own loop on this thread; the timer answers them there.</summary>
		void AnswerBoxes()
		{
			foreach (Form f in new ArrayList(Application.OpenForms))
			{
				if (f.GetType().Name != "MessageBoxForm" || !f.Visible) continue;
				messages.Add((string)f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(f));
				foreach (Control c in f.Controls)
					if (c is Button && (c.Text.Replace("&", "") == answer || c.Text.Replace("&", "") == "OK"))
					{
						((Button)c).PerformClick();
						break;
					}
			}
		}

		protected Form_Main NewForm()
		{
			form = new Form_Main();
			return form;
		}

		protected T Field<T>(string name)
		{
			return (T)typeof(Form_Main).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Public).GetValue(form);
		}

		protected void Call(string handler, params object[] args)
		{
			if (args.Length == 0) args = new object[] { form, EventArgs.Empty };
			typeof(Form_Main).GetMethod(handler, BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Public | BindingFlags.Static).Invoke(form, args);
		}

		protected static object Raw(string key, string name)
		{
			using (RegistryKey k = Registry.CurrentUser.OpenSubKey(key))
				return k == null ? null : k.GetValue(name);
		}

		/// <summary>Lets the form's events and timers run until the condition holds (at most 15 s).</summary>
		protected static bool WaitFor(Func<bool> condition)
		{
			for (int i = 0; i < 150 && !condition(); i++)
			{
				Application.DoEvents();
				Thread.Sleep(100);
			}
			return condition();
		}

		protected static Process[] Running(string name)
		{
			return Process.GetProcessesByName(name);
		}
	}
}
