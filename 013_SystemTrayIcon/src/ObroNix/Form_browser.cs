using System;
using System.Drawing;
using System.Windows.Forms;

namespace ObroNix
{
	/// <summary>
	/// The product's browser form: shows a RALVAVAN server's pages in a WebBrowser, with the address,
	/// a list of the pages visited (the thumbnails), a tool box and a menu that asks the tray program
	/// for the server list or the local account manager. The page renderer itself is the host's
	/// (under Mono the page area may stay blank). Closing by the user hides it.
	/// </summary>
	public class Form_browser : System.Windows.Forms.Form
	{
		public delegate void AccountSelectClickDelegate();
		public delegate void SelectServerEventDelegate();
		public event AccountSelectClickDelegate accountSelectClickEvent;
		public event SelectServerEventDelegate selectServerEvent;

		public Form4 form4 = new Form4();
		public Form toolboxPanel = new Form();

		private WebBrowser webBrowser1 = new WebBrowser();
		private TextBox textBox_address = new TextBox();
		private ListBox listBox_thumbnails = new ListBox();
		private Label label_status = new Label();
		private string serverURL = "";

		public Form_browser()
		{
			Text = "ObroNix";
			ClientSize = new Size(800, 560);
			MenuStrip menu = new MenuStrip();
			menu.Items.Add("Select a Server", null, delegate { if (selectServerEvent != null) selectServerEvent(); });
			menu.Items.Add("Local Accounts", null, delegate { if (accountSelectClickEvent != null) accountSelectClickEvent(); });
			menu.Items.Add("Refresh", null, delegate { RefreshWeb(); });
			menu.Items.Add("Thumbnails", null, delegate { listBox_thumbnails.Visible = !listBox_thumbnails.Visible; });
			menu.Items.Add("Tool Box", null, delegate { toolboxPanel.Show(); toolboxPanel.Activate(); });
			menu.Items.Add("Log out", null, delegate { logOut(); });
			textBox_address.Dock = DockStyle.Top;
			textBox_address.KeyDown += delegate(object s, KeyEventArgs e) { if (e.KeyCode == Keys.Enter) navigate(textBox_address.Text); };
			listBox_thumbnails.Dock = DockStyle.Left;
			listBox_thumbnails.Width = 200;
			listBox_thumbnails.Visible = false;
			listBox_thumbnails.DoubleClick += delegate { if (listBox_thumbnails.SelectedItem != null) navigate(listBox_thumbnails.SelectedItem.ToString()); };
			label_status.Dock = DockStyle.Bottom;
			label_status.Text = "Not connected";
			webBrowser1.Dock = DockStyle.Fill;
			webBrowser1.Navigated += delegate(object s, WebBrowserNavigatedEventArgs e) { if (e.Url != null && e.Url.ToString().StartsWith("http")) textBox_address.Text = e.Url.ToString(); };
			Controls.Add(webBrowser1);
			Controls.Add(listBox_thumbnails);
			Controls.Add(textBox_address);
			Controls.Add(label_status);
			Controls.Add(menu);
			MainMenuStrip = menu;

			toolboxPanel.Text = "Tool Box";
			toolboxPanel.FormBorderStyle = FormBorderStyle.FixedToolWindow;
			toolboxPanel.ClientSize = new Size(240, 40);
			FlowLayoutPanel tools = new FlowLayoutPanel();
			tools.Dock = DockStyle.Fill;
			tools.Controls.Add(toolButton("Back", delegate { webBrowser1.GoBack(); }));
			tools.Controls.Add(toolButton("Forward", delegate { webBrowser1.GoForward(); }));
			tools.Controls.Add(toolButton("Home", delegate { RefreshWeb(); }));
			toolboxPanel.Controls.Add(tools);
			toolboxPanel.FormClosing += hideOnUserClose;
			FormClosing += hideOnUserClose;
		}

		/// <summary>Opens a server's page: it becomes the home page that RefreshWeb goes back to.</summary>
		public void ConnectToServer(string url)
		{
			serverURL = url;
			label_status.Text = "Server: " + url;
			navigate(url);
		}

		public void updateServerName(string name)
		{
			Text = "ObroNix - " + name;
		}

		public void RefreshWeb()
		{
			if (serverURL != "") navigate(serverURL);
		}

		/// <summary>Leaves the server's pages; the server stays chosen, so RefreshWeb opens it again.</summary>
		public void logOut()
		{
			webBrowser1.Navigate("about:blank");
			textBox_address.Text = "";
			label_status.Text = "Logged out of " + serverURL;
		}

		public void HideThumbnails()
		{
			listBox_thumbnails.Visible = false;
		}

		private void navigate(string url)
		{
			textBox_address.Text = url;
			if (!listBox_thumbnails.Items.Contains(url)) listBox_thumbnails.Items.Add(url);
			try
			{
				webBrowser1.Navigate(url);
			}
			catch (Exception ex)
			{
				label_status.Text = url + ": " + ex.Message;
			}
		}

		private static Button toolButton(string text, EventHandler click)
		{
			Button b = new Button();
			b.Text = text;
			b.Width = 70;
			b.Click += click;
			return b;
		}

		private static void hideOnUserClose(object sender, FormClosingEventArgs e)
		{
			if (e.CloseReason == CloseReason.UserClosing)
			{
				e.Cancel = true;
				((Form)sender).Hide();
			}
		}
	}

	/// <summary>
	/// The evaluation reminder: while it nags, it comes up every 15 minutes. stopNagging ends that
	/// for good (the tray program calls it once a licence is valid).
	/// </summary>
	public class Form4 : System.Windows.Forms.Form
	{
		private Timer nagTimer = new Timer();

		public Form4()
		{
			Text = "RALVAVAN Evaluation";
			FormBorderStyle = FormBorderStyle.FixedToolWindow;
			ClientSize = new Size(320, 60);
			Label l = new Label();
			l.Dock = DockStyle.Fill;
			l.Text = "This RALVAVAN is an evaluation copy. Activate your licence from the tray menu (\"License to:\").";
			Controls.Add(l);
			nagTimer.Interval = 15 * 60 * 1000;
			nagTimer.Tick += delegate { Show(); Activate(); };
			nagTimer.Start();
			FormClosing += delegate(object s, FormClosingEventArgs e) { if (e.CloseReason == CloseReason.UserClosing) { e.Cancel = true; Hide(); } };
		}

		public void stopNagging()
		{
			nagTimer.Stop();
		}
	}
}
