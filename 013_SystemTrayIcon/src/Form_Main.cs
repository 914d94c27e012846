/*
 * Runs a tray-icon control program that keeps the user's server list in UserSetting, with the URL
 * as key and a nickname as value. It lets the user add, rename, remove and pick a server, and it
 * hands the chosen address to a browser window. Main admits one instance through named mutexes and
 * runs Form_Main, whose constructor ends an older helper, checks a registration and a license, and
 * wires list and browser events. Each Load merges local sites and a fixed online entry into the
 * list, reads the saved current server and rebuilds the list view. Handlers change UserSetting and
 * call saveSettings, which writes the current server and the pop-up choice back to file.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Security.Permissions;
using System.Threading;
using System.Collections;
using System.Runtime.InteropServices;


namespace SystemTrayIcon
{
	/// <summary>
	/// Form_Main is both the server-list window and the owner of the tray icon; a user close only
	/// hides the window, so the icon and its menu stay alive for the life of the process.
	/// </summary>
	[PermissionSet(SecurityAction.Demand, Name="FullTrust")]
	[System.Runtime.InteropServices.ComVisible(true)]

	public class Form_Main : System.Windows.Forms.Form
	{
		private System.Windows.Forms.NotifyIcon notifyIcon1;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.Label label3;
		private System.Windows.Forms.Button button2;
		private System.Windows.Forms.Button button3;
		private System.Windows.Forms.Button button_addNewServer;
		private System.Windows.Forms.Button button_RemoveServer;
		private System.Windows.Forms.Panel panel_newServer;
		private System.Windows.Forms.TextBox textBox_serverName;
		private System.Windows.Forms.TextBox textBox_serverURL;
		private System.Windows.Forms.Label label4;
		private System.Windows.Forms.ListView listView1;
		private System.Windows.Forms.Button button_done;
		private System.Windows.Forms.Panel panel1;
		private System.Windows.Forms.TextBox textBox_selectedURL;
		private System.Windows.Forms.Button button_connect;
		private System.Windows.Forms.Panel panel2;
		private System.Windows.Forms.GroupBox groupBox1;
		private System.Windows.Forms.Label label_currentServer;
		private System.Windows.Forms.Label label5;
		private System.Windows.Forms.ContextMenuStrip contextMenuStrip1;
		private System.Windows.Forms.ToolStripMenuItem toolStripMenuItem1_notebook;
		private System.Windows.Forms.ToolStripMenuItem toolStripMenuItem1_browser;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem1;
		private System.Windows.Forms.ToolStripMenuItem loginToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem quitToolStripMenuItem;
		private System.Windows.Forms.RichTextBox richTextBox1;
		private System.Windows.Forms.ToolStripMenuItem toolBoxToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem activateLicenseToolStripMenuItem;
		private System.Windows.Forms.CheckBox checkBox_popup;
		private System.ComponentModel.IContainer components;
		/// <summary>
		/// Created by the field initializers, before the constructor body runs, so the
		/// constructor's license checks and event wiring can use it at once.
		/// </summary>
		private CherryTomato_Server.MainForm licenseform = new CherryTomato_Server.MainForm();

		/// <summary>
		/// Created once in the constructor and reused; every connect path calls ConnectToServer on
		/// it and then Show and Activate.
		/// </summary>
		ObroNix.Form_browser form_browser;

		public string currentServerName;
		public string currentServerURL;

		ArrayList serverList_ = new ArrayList();

		/// <summary>
		/// Order matters here: the old helper is killed before any control exists, and
		/// InitializeComponent runs before any control such as activateLicenseToolStripMenuItem is
		/// touched. The browser form also exists before its events are wired at the end.
		/// </summary>
		public Form_Main()
		{
			// 
			// Kill ther older version of RALVAVANS
			//
			KillOldRalvavanFileSync();

			InitializeComponent();
			System.Windows.Forms.Application.EnableVisualStyles();

			string currentExePath = Ralvavan.Config.Registry.clientLocation;
			try
			{
				// When the check reports local servers that are not registered, a helper in the
				// startup folder is started and the user is told to wait; the constructor goes on
				// without waiting for it.
				if (!CassiniConfiguration.CassiniRegister.checkCassiniRegistration())
				{
					System.Diagnostics.Process.Start(System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "RegisterCasini.exe"));
					System.Windows.Forms.MessageBox.Show("Found local RALVAVAN servers not yet registered. Try to register. Wait until you see the 'RALVAVAN Message' says 'complete'...");
				}
			}
			catch
			{
				// If the registration check throws, the helper is started all the same, from the
				// startup folder as above.
				System.Diagnostics.Process.Start(System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "RegisterCasini.exe"));
				
			}

			if (form_browser == null) form_browser = new ObroNix.Form_browser();
			// These three list handlers are wired here and not in InitializeComponent; they drive
			// connect on click and double-click, and rename after a label edit.
			listView1.AfterLabelEdit+=new LabelEditEventHandler(listView1_AfterLabelEdit);
			listView1.SelectedIndexChanged+=new EventHandler(listView1_SelectedIndexChanged);
			listView1.DoubleClick+=new EventHandler(listView1_DoubleClick);
			
			// There are three outcomes. An invalid license with a negative evaluation day count
			// shows and activates the license form. An invalid one with days left shows it with
			// its timer off. A valid one hides it and puts the holder's name on the menu item.
			if (!licenseform.isValidLicense())
			{
				if (licenseform.evaluationDaysLeft() < 0)
				{
					licenseform.Visible = true;
					licenseform.Activate();
				}
				else
				{
					licenseform.Visible = true;
					licenseform.timer.Enabled = false;
				}
			}
			else
			{
				licenseform.Visible = false;
				licenseform.timer.Enabled = false;
				activateLicenseToolStripMenuItem.Text = "License to:" + licenseform.grantedTo();
			}
			// From here on, a license that becomes valid relabels the menu and returns the user to
			// the browser through the bool overload below.
			licenseform.validLicenseEvent+=new CherryTomato_Server.MainForm.ValidLicenseEventHandler(licenseform_validLicenseEvent);

			form_browser.accountSelectClickEvent +=new ObroNix.Form_browser.AccountSelectClickDelegate(form_browser_accountSelectClickEvent);
			form_browser.selectServerEvent +=new ObroNix.Form_browser.SelectServerEventDelegate(form_browser_selectServerEvent);
		}

		private void checkBox_popup_CheckStateChanged(object sender, EventArgs e)
		{
			// The box means "do not pop up", so the stored flag is its inverse: checked writes
			// "false" and unchecked writes "true". The file is written on every change.
			UserSetting.autoPopupServerList = (checkBox_popup.Checked == true) ? "false" : "true";
			UserSetting.saveSettingToFile();
		}

		/// <summary>
		/// Runs before InitializeComponent, so any running "Ralvavan File Sync" is gone before this
		/// form is built. A failed Kill is ignored and the loop goes on.
		/// </summary>
		private void KillOldRalvavanFileSync()
		{
			//
			// Kill old RALVAVAN File Sync
			//
			System.Diagnostics.Process[] processes = System.Diagnostics.Process.GetProcessesByName("Ralvavan File Sync");

			// Iterate through all the Process objects
			foreach (System.Diagnostics.Process p in processes)
			{
				try
				{
					p.Kill();
				}
				catch
				{
				}
			}	
		
			
		}


		/// <summary>
		/// Raised by the browser form to bring this server-list window to the front.
		/// </summary>
		private void form_browser_selectServerEvent()
		{
			this.Show();
			this.Activate();
		}

		/// <summary>
		/// Starts the account manager from the startup folder only when the file exists; otherwise
		/// nothing happens.
		/// </summary>
		private void form_browser_accountSelectClickEvent()
		{	
			string exePath = System.Windows.Forms.Application.StartupPath + @"\";
			string exeAccountMgr = exePath + @"LocalRalvavanAccounts.exe";
	
			if (System.IO.File.Exists(exeAccountMgr))
			{
				System.Diagnostics.Process.Start(exeAccountMgr);
			}
	
		}

		/// <summary>
		/// Matches the whole process name against the fixed list, ignoring case. For example,
		/// "ralvavannote" matches "RalvavanNote", but "RalvavanNote2" does not.
		/// </summary>
		private bool isRalvavanProcess(string name)
		{
			string [] ralvavanTypes = {"Ralvavan File Sync",
										  "ralvavan_browser2",
										  "RalvavanNote",
										  "thumbnails_spinOff",
										  "PSUmgr",
										  "PSImport",
			                              "Ralvavan Folder Scanner_Local",
										  "PSBGui",
										  "PSBackup",
										  "RALVAVAN.FlashMessage",
										  "LocalRalvavanAccounts"
									  };
			foreach (string type in ralvavanTypes)
			{
				if (name.ToLower() == type.ToLower()) return true;
			}
			
			return false;
		}

		private void kill_RalvavanProcesses()
		{
			// Reading ProcessName or calling Kill can throw for a process that has exited or
			// cannot be opened; each such error is swallowed, and the loop moves on to the next
			// process.
			System.Diagnostics.Process[] allProcesses = System.Diagnostics.Process.GetProcesses();
			foreach (System.Diagnostics.Process p in allProcesses)
			{
				try
				{
					if (isRalvavanProcess(p.ProcessName))
					{
						p.Kill();
					}
				}
				catch
				{}
				
			}
		}
	
		/// <summary>
		/// Runs when the license form reports a valid license. It relabels the menu, stops and
		/// hides the browser's form4, logs the browser out, brings the browser forward and hides
		/// the license form.
		/// </summary>
		private void licenseform_validLicenseEvent(bool granted)
		{
			activateLicenseToolStripMenuItem.Text = "License to:" + licenseform.grantedTo();
		

			form_browser.form4.stopNagging();
			form_browser.form4.Visible = false;
			form_browser.logOut();
			form_browser.Show();
			form_browser.Activate();
			licenseform.Visible = false;
		}

		private void licenseform_validLicenseEvent()
		{
			licenseform.Visible = false;
			licenseform.timer.Enabled = false;
			activateLicenseToolStripMenuItem.Text = "License to:" + licenseform.grantedTo();
		}

		private void accountForm_loginOk()
		{
			form_browser.RefreshWeb();
			form_browser.Show();
			form_browser.Activate();
		}



		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing && components!=null )
			{
				components.Dispose();
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Form_Main));
			this.notifyIcon1 = new System.Windows.Forms.NotifyIcon(this.components);
			this.contextMenuStrip1 = new System.Windows.Forms.ContextMenuStrip(this.components);
			this.quitToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.activateLicenseToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.toolStripMenuItem1 = new System.Windows.Forms.ToolStripSeparator();
			this.toolBoxToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.toolStripMenuItem1_notebook = new System.Windows.Forms.ToolStripMenuItem();
			this.toolStripMenuItem1_browser = new System.Windows.Forms.ToolStripMenuItem();
			this.loginToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.button_addNewServer = new System.Windows.Forms.Button();
			this.label1 = new System.Windows.Forms.Label();
			this.button_RemoveServer = new System.Windows.Forms.Button();
			this.panel_newServer = new System.Windows.Forms.Panel();
			this.richTextBox1 = new System.Windows.Forms.RichTextBox();
			this.textBox_serverName = new System.Windows.Forms.TextBox();
			this.label4 = new System.Windows.Forms.Label();
			this.button3 = new System.Windows.Forms.Button();
			this.button2 = new System.Windows.Forms.Button();
			this.label3 = new System.Windows.Forms.Label();
			this.label2 = new System.Windows.Forms.Label();
			this.textBox_serverURL = new System.Windows.Forms.TextBox();
			this.listView1 = new System.Windows.Forms.ListView();
			this.textBox_selectedURL = new System.Windows.Forms.TextBox();
			this.button_done = new System.Windows.Forms.Button();
			this.panel1 = new System.Windows.Forms.Panel();
			this.groupBox1 = new System.Windows.Forms.GroupBox();
			this.label_currentServer = new System.Windows.Forms.Label();
			this.button_connect = new System.Windows.Forms.Button();
			this.panel2 = new System.Windows.Forms.Panel();
			this.label5 = new System.Windows.Forms.Label();
			this.checkBox_popup = new System.Windows.Forms.CheckBox();
			this.contextMenuStrip1.SuspendLayout();
			this.panel_newServer.SuspendLayout();
			this.panel1.SuspendLayout();
			this.groupBox1.SuspendLayout();
			this.SuspendLayout();
			// 
			// notifyIcon1
			// 
			this.notifyIcon1.BalloonTipText = "Right click...";
			this.notifyIcon1.ContextMenuStrip = this.contextMenuStrip1;
			this.notifyIcon1.Icon = ((System.Drawing.Icon)(resources.GetObject("notifyIcon1.Icon")));
			this.notifyIcon1.Text = "Welcome to Ralvavan, loading...";
			this.notifyIcon1.Visible = true;
			this.notifyIcon1.MouseDoubleClick += new System.Windows.Forms.MouseEventHandler(this.notifyIcon1_MouseDoubleClick);
			// 
			// contextMenuStrip1
			// 
			this.contextMenuStrip1.BackColor = System.Drawing.Color.WhiteSmoke;
			this.contextMenuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.quitToolStripMenuItem,
            this.activateLicenseToolStripMenuItem,
            this.toolStripMenuItem1,
            this.toolBoxToolStripMenuItem,
            this.toolStripMenuItem1_notebook,
            this.toolStripMenuItem1_browser,
            this.loginToolStripMenuItem});
			this.contextMenuStrip1.Name = "contextMenuStrip1";
			this.contextMenuStrip1.Size = new System.Drawing.Size(188, 142);
			this.contextMenuStrip1.Opening += new System.ComponentModel.CancelEventHandler(this.contextMenuStrip1_Opening);
			// 
			// quitToolStripMenuItem
			// 
			this.quitToolStripMenuItem.BackColor = System.Drawing.Color.WhiteSmoke;
			this.quitToolStripMenuItem.ForeColor = System.Drawing.Color.Black;
			this.quitToolStripMenuItem.Name = "quitToolStripMenuItem";
			this.quitToolStripMenuItem.Size = new System.Drawing.Size(187, 22);
			this.quitToolStripMenuItem.Text = "Quit";
			this.quitToolStripMenuItem.Click += new System.EventHandler(this.quitToolStripMenuItem_Click);
			// 
			// activateLicenseToolStripMenuItem
			// 
			this.activateLicenseToolStripMenuItem.Name = "activateLicenseToolStripMenuItem";
			this.activateLicenseToolStripMenuItem.Size = new System.Drawing.Size(187, 22);
			this.activateLicenseToolStripMenuItem.Text = "License to: [Evaluation]";
			this.activateLicenseToolStripMenuItem.Click += new System.EventHandler(this.activateLicenseToolStripMenuItem_Click);
			// 
			// toolStripMenuItem1
			// 
			this.toolStripMenuItem1.BackColor = System.Drawing.Color.WhiteSmoke;
			this.toolStripMenuItem1.Name = "toolStripMenuItem1";
			this.toolStripMenuItem1.Size = new System.Drawing.Size(184, 6);
			// 
			// toolBoxToolStripMenuItem
			// 
			this.toolBoxToolStripMenuItem.BackColor = System.Drawing.Color.LightSalmon;
			this.toolBoxToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("toolBoxToolStripMenuItem.Image")));
			this.toolBoxToolStripMenuItem.Name = "toolBoxToolStripMenuItem";
			this.toolBoxToolStripMenuItem.Size = new System.Drawing.Size(187, 22);
			this.toolBoxToolStripMenuItem.Text = "Tool Box";
			this.toolBoxToolStripMenuItem.Click += new System.EventHandler(this.toolBoxToolStripMenuItem_Click);
			// 
			// toolStripMenuItem1_notebook
			// 
			this.toolStripMenuItem1_notebook.BackColor = System.Drawing.Color.LightGreen;
			this.toolStripMenuItem1_notebook.Image = global::SystemTrayIcon.Properties.Resources.RalvavanNote_M;
			this.toolStripMenuItem1_notebook.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.toolStripMenuItem1_notebook.Name = "toolStripMenuItem1_notebook";
			this.toolStripMenuItem1_notebook.Size = new System.Drawing.Size(187, 22);
			this.toolStripMenuItem1_notebook.Text = "RALVAVAN NoteBook";
			this.toolStripMenuItem1_notebook.Click += new System.EventHandler(this.toolStripMenuItem1_notebook_Click);
			// 
			// toolStripMenuItem1_browser
			// 
			this.toolStripMenuItem1_browser.BackColor = System.Drawing.Color.LightPink;
			this.toolStripMenuItem1_browser.Image = global::SystemTrayIcon.Properties.Resources.Ralvavan;
			this.toolStripMenuItem1_browser.Name = "toolStripMenuItem1_browser";
			this.toolStripMenuItem1_browser.Size = new System.Drawing.Size(187, 22);
			this.toolStripMenuItem1_browser.Text = "ObroNix";
			this.toolStripMenuItem1_browser.Click += new System.EventHandler(this.toolStripMenuItem1_browser_Click);
			// 
			// loginToolStripMenuItem
			// 
			this.loginToolStripMenuItem.BackColor = System.Drawing.Color.LightYellow;
			this.loginToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("loginToolStripMenuItem.Image")));
			this.loginToolStripMenuItem.Name = "loginToolStripMenuItem";
			this.loginToolStripMenuItem.Size = new System.Drawing.Size(187, 22);
			this.loginToolStripMenuItem.Text = "Select a Server";
			this.loginToolStripMenuItem.Click += new System.EventHandler(this.loginToolStripMenuItem_Click);
			// 
			// button_addNewServer
			// 
			this.button_addNewServer.Cursor = System.Windows.Forms.Cursors.Hand;
			this.button_addNewServer.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.button_addNewServer.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
			this.button_addNewServer.Location = new System.Drawing.Point(160, 266);
			this.button_addNewServer.Name = "button_addNewServer";
			this.button_addNewServer.Size = new System.Drawing.Size(152, 24);
			this.button_addNewServer.TabIndex = 6;
			this.button_addNewServer.Text = "Add a New Server Location";
			this.button_addNewServer.Click += new System.EventHandler(this.button_addNewServer_Click);
			// 
			// label1
			// 
			this.label1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.label1.Location = new System.Drawing.Point(16, 64);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(280, 26);
			this.label1.TabIndex = 5;
			this.label1.Text = "2. Your Server List ( click to connect):";
			// 
			// button_RemoveServer
			// 
			this.button_RemoveServer.Cursor = System.Windows.Forms.Cursors.Hand;
			this.button_RemoveServer.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.button_RemoveServer.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
			this.button_RemoveServer.Location = new System.Drawing.Point(160, 312);
			this.button_RemoveServer.Name = "button_RemoveServer";
			this.button_RemoveServer.Size = new System.Drawing.Size(152, 23);
			this.button_RemoveServer.TabIndex = 9;
			this.button_RemoveServer.Text = "Remove a Server Location";
			this.button_RemoveServer.Click += new System.EventHandler(this.button_RemoveServer_Click);
			// 
			// panel_newServer
			// 
			this.panel_newServer.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(128)))));
			this.panel_newServer.Controls.Add(this.richTextBox1);
			this.panel_newServer.Controls.Add(this.textBox_serverName);
			this.panel_newServer.Controls.Add(this.label4);
			this.panel_newServer.Controls.Add(this.button3);
			this.panel_newServer.Controls.Add(this.button2);
			this.panel_newServer.Controls.Add(this.label3);
			this.panel_newServer.Controls.Add(this.label2);
			this.panel_newServer.Controls.Add(this.textBox_serverURL);
			this.panel_newServer.Location = new System.Drawing.Point(16, 64);
			this.panel_newServer.Name = "panel_newServer";
			this.panel_newServer.Size = new System.Drawing.Size(320, 271);
			this.panel_newServer.TabIndex = 10;
			this.panel_newServer.Visible = false;
			// 
			// richTextBox1
			// 
			this.richTextBox1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(128)))));
			this.richTextBox1.BorderStyle = System.Windows.Forms.BorderStyle.None;
			this.richTextBox1.ForeColor = System.Drawing.Color.Gray;
			this.richTextBox1.Location = new System.Drawing.Point(16, 216);
			this.richTextBox1.Name = "richTextBox1";
			this.richTextBox1.Size = new System.Drawing.Size(293, 40);
			this.richTextBox1.TabIndex = 11;
			this.richTextBox1.Text = "Note: to setup this computer for remote login,  you need to add the server port to" +
    "  Window firewall exception. ";
			// 
			// textBox_serverName
			// 
			this.textBox_serverName.Location = new System.Drawing.Point(24, 32);
			this.textBox_serverName.Name = "textBox_serverName";
			this.textBox_serverName.Size = new System.Drawing.Size(262, 20);
			this.textBox_serverName.TabIndex = 0;
			this.textBox_serverName.Text = "[server nickname]";
			// 
			// label4
			// 
			this.label4.Location = new System.Drawing.Point(48, 80);
			this.label4.Name = "label4";
			this.label4.Size = new System.Drawing.Size(222, 40);
			this.label4.TabIndex = 10;
			this.label4.Text = "Examples:  http://localhost:1234/,  http://photoalbum.example/,  http://[compu" +
    "ter name]:[port number]/.";
			// 
			// button3
			// 
			this.button3.Cursor = System.Windows.Forms.Cursors.Hand;
			this.button3.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.button3.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
			this.button3.Location = new System.Drawing.Point(186, 160);
			this.button3.Name = "button3";
			this.button3.Size = new System.Drawing.Size(72, 24);
			this.button3.TabIndex = 9;
			this.button3.Text = "Cancel";
			this.button3.Click += new System.EventHandler(this.button3_Click);
			// 
			// button2
			// 
			this.button2.BackColor = System.Drawing.SystemColors.Control;
			this.button2.Cursor = System.Windows.Forms.Cursors.Hand;
			this.button2.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.button2.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
			this.button2.Location = new System.Drawing.Point(48, 160);
			this.button2.Name = "button2";
			this.button2.Size = new System.Drawing.Size(72, 24);
			this.button2.TabIndex = 8;
			this.button2.Text = "Ok";
			this.button2.UseVisualStyleBackColor = false;
			this.button2.Click += new System.EventHandler(this.button2_Click);
			// 
			// label3
			// 
			this.label3.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.label3.Location = new System.Drawing.Point(8, 64);
			this.label3.Name = "label3";
			this.label3.Size = new System.Drawing.Size(200, 56);
			this.label3.TabIndex = 3;
			this.label3.Text = "Server address:";
			// 
			// label2
			// 
			this.label2.BackColor = System.Drawing.Color.Transparent;
			this.label2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.label2.Location = new System.Drawing.Point(8, 8);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(160, 23);
			this.label2.TabIndex = 2;
			this.label2.Text = "Name this server:";
			// 
			// textBox_serverURL
			// 
			this.textBox_serverURL.Location = new System.Drawing.Point(24, 128);
			this.textBox_serverURL.Name = "textBox_serverURL";
			this.textBox_serverURL.Size = new System.Drawing.Size(262, 20);
			this.textBox_serverURL.TabIndex = 1;
			this.textBox_serverURL.Text = "[server URL]";
			// 
			// listView1
			// 
			this.listView1.FullRowSelect = true;
			this.listView1.LabelEdit = true;
			this.listView1.Location = new System.Drawing.Point(16, 96);
			this.listView1.Name = "listView1";
			this.listView1.Size = new System.Drawing.Size(320, 128);
			this.listView1.Sorting = System.Windows.Forms.SortOrder.Ascending;
			this.listView1.TabIndex = 11;
			this.listView1.UseCompatibleStateImageBehavior = false;
			this.listView1.View = System.Windows.Forms.View.Details;
			// 
			// textBox_selectedURL
			// 
			this.textBox_selectedURL.Location = new System.Drawing.Point(16, 240);
			this.textBox_selectedURL.Name = "textBox_selectedURL";
			this.textBox_selectedURL.Size = new System.Drawing.Size(320, 20);
			this.textBox_selectedURL.TabIndex = 12;
			this.textBox_selectedURL.Text = "[selected server URL]";
			// 
			// button_done
			// 
			this.button_done.BackColor = System.Drawing.SystemColors.Control;
			this.button_done.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
			this.button_done.Location = new System.Drawing.Point(16, 312);
			this.button_done.Name = "button_done";
			this.button_done.Size = new System.Drawing.Size(56, 23);
			this.button_done.TabIndex = 13;
			this.button_done.Text = "Done";
			this.button_done.UseVisualStyleBackColor = false;
			this.button_done.Click += new System.EventHandler(this.button_done_Click);
			// 
			// panel1
			// 
			this.panel1.AutoScroll = true;
			this.panel1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(204)))), ((int)(((byte)(255)))), ((int)(((byte)(153)))));
			this.panel1.Controls.Add(this.panel_newServer);
			this.panel1.Controls.Add(this.groupBox1);
			this.panel1.Controls.Add(this.button_connect);
			this.panel1.Controls.Add(this.label1);
			this.panel1.Controls.Add(this.listView1);
			this.panel1.Controls.Add(this.textBox_selectedURL);
			this.panel1.Controls.Add(this.button_done);
			this.panel1.Controls.Add(this.button_addNewServer);
			this.panel1.Controls.Add(this.button_RemoveServer);
			this.panel1.Location = new System.Drawing.Point(8, 44);
			this.panel1.Name = "panel1";
			this.panel1.Size = new System.Drawing.Size(353, 346);
			this.panel1.TabIndex = 14;
			// 
			// groupBox1
			// 
			this.groupBox1.Controls.Add(this.label_currentServer);
			this.groupBox1.Location = new System.Drawing.Point(8, 8);
			this.groupBox1.Name = "groupBox1";
			this.groupBox1.Size = new System.Drawing.Size(328, 44);
			this.groupBox1.TabIndex = 16;
			this.groupBox1.TabStop = false;
			this.groupBox1.Text = "1. You are currently connected to server:";
			// 
			// label_currentServer
			// 
			this.label_currentServer.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.label_currentServer.Location = new System.Drawing.Point(24, 16);
			this.label_currentServer.Name = "label_currentServer";
			this.label_currentServer.Size = new System.Drawing.Size(272, 23);
			this.label_currentServer.TabIndex = 0;
			this.label_currentServer.Text = "[not selected]";
			// 
			// button_connect
			// 
			this.button_connect.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(128)))));
			this.button_connect.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
			this.button_connect.Location = new System.Drawing.Point(16, 266);
			this.button_connect.Name = "button_connect";
			this.button_connect.Size = new System.Drawing.Size(112, 23);
			this.button_connect.TabIndex = 14;
			this.button_connect.Text = "Connect To Server";
			this.button_connect.UseVisualStyleBackColor = false;
			this.button_connect.Click += new System.EventHandler(this.button_connect_Click);
			// 
			// panel2
			// 
			this.panel2.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(217)))), ((int)(((byte)(132)))));
			this.panel2.Location = new System.Drawing.Point(0, 0);
			this.panel2.Name = "panel2";
			this.panel2.Size = new System.Drawing.Size(361, 16);
			this.panel2.TabIndex = 15;
			// 
			// label5
			// 
			this.label5.AutoSize = true;
			this.label5.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.label5.Location = new System.Drawing.Point(60, 19);
			this.label5.Name = "label5";
			this.label5.Size = new System.Drawing.Size(210, 20);
			this.label5.TabIndex = 16;
			this.label5.Text = "Select an RALVAVAN server";
			// 
			// checkBox_popup
			// 
			this.checkBox_popup.AutoSize = true;
			this.checkBox_popup.Location = new System.Drawing.Point(24, 396);
			this.checkBox_popup.Name = "checkBox_popup";
			this.checkBox_popup.Size = new System.Drawing.Size(150, 17);
			this.checkBox_popup.TabIndex = 17;
			this.checkBox_popup.Text = "Do not pop up after restart";
			this.checkBox_popup.UseVisualStyleBackColor = true;
			// 
			// Form_Main
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(217)))), ((int)(((byte)(132)))));
			this.ClientSize = new System.Drawing.Size(370, 423);
			this.Controls.Add(this.checkBox_popup);
			this.Controls.Add(this.label5);
			this.Controls.Add(this.panel2);
			this.Controls.Add(this.panel1);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.MaximizeBox = false;
			this.Name = "Form_Main";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "RALVAVAN Server List";
			this.Load += new System.EventHandler(this.Form_Main_Load);
			this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Form_Main_FormClosing);
			this.contextMenuStrip1.ResumeLayout(false);
			this.panel_newServer.ResumeLayout(false);
			this.panel_newServer.PerformLayout();
			this.panel1.ResumeLayout(false);
			this.panel1.PerformLayout();
			this.groupBox1.ResumeLayout(false);
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion


		/// <summary>
		/// A user close is cancelled and only hides the window. An application exit or a Windows
		/// shutdown kills the listed helper processes. Any other reason lets the close go on, and
		/// only with Ctrl alone held down does it also remove the tray icon and kill three named
		/// processes.
		/// </summary>
		private void Form_Main_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
		{
			if (e.CloseReason == System.Windows.Forms.CloseReason.UserClosing)
			{
				e.Cancel = true;
				this.Visible = false;
				return;
			}
			if (e.CloseReason == System.Windows.Forms.CloseReason.ApplicationExitCall || e.CloseReason == System.Windows.Forms.CloseReason.WindowsShutDown)
			{
				try
				{
					//
					// Kill browser and RALVAVAN file sync and account manager
					//
					kill_RalvavanProcesses();
				}
				catch
				{
				}
			}
			else
			{
				
				
				if (System.Windows.Forms.Control.ModifierKeys == System.Windows.Forms.Keys.Control)
				{
					notifyIcon1.Visible = false;
					notifyIcon1.Dispose();
					// One try covers all three loops, so the first Kill that throws skips every
					// process after it.
					try
					{
						for (int i=0; i< System.Diagnostics.Process.GetProcessesByName("ObroNix").Length;i++)
						{
							System.Diagnostics.Process aProc = System.Diagnostics.Process.GetProcessesByName("ObroNix")[i];
							aProc.Kill();
						}
						//
						// Kill RALVAVAN File Sync
						//
						for (int i=0; i< System.Diagnostics.Process.GetProcessesByName("Ralvavan File Sync").Length;i++)
						{
							System.Diagnostics.Process aProc = System.Diagnostics.Process.GetProcessesByName("Ralvavan File Sync")[i];
							aProc.Kill();
						}	
	
						//
						// Kill RALVAVAN Local Account Manager
						//
						for (int i=0; i< System.Diagnostics.Process.GetProcessesByName("LocalRalvavanAccounts").Length;i++)
						{
							System.Diagnostics.Process aProc = System.Diagnostics.Process.GetProcessesByName("LocalRalvavanAccounts")[i];
							aProc.Kill();
						}	
					}
					catch
					{
					}
				}
			}

		}

		#region STAThreadAttribute() during Main. */
		/// <summary>
		/// Windows Forms needs the UI thread in a single-threaded apartment.
		/// </summary>
		[STAThread()]
		static void Main(string[] args)		
		{
			// The "quit" argument ends ObroNix processes and returns before the mutex is touched,
			// so it works while another instance is running.
			if (args.Length > 0)
				if (args[0].ToLower() == "quit")
					{
						for (int i=0; i< System.Diagnostics.Process.GetProcessesByName("ObroNix").Length;i++)
						{
							System.Diagnostics.Process aProc = System.Diagnostics.Process.GetProcessesByName("ObroNix")[i];
							aProc.Kill();
						}
						return;
					}
			// Every instance must use the same name, because the lock is found by name across
			// processes.
			string mutexName = "64884AA1-99E3-44b8-8F04-2B0C58E88D80";
			bool mustStart;
			// Asks for ownership when the mutex is created. WaitOne below returns at once when
			// this thread already owns it, and waits up to one second when another instance holds
			// it.
			Mutex processLock = new Mutex(true, mutexName, out mustStart);

			try
			{
				// Both locks must be taken before the form runs; if either fails, the user is only
				// told where the running icon is, and this process ends.
				if(processLock.WaitOne(1000, false) && RALVAVAN.WindowsImporter.NamedMutexLock.Take(mutexName))
				{
					System.Windows.Forms.Application.EnableVisualStyles();
					System.Windows.Forms.Application.Run(new Form_Main());
				}
				else
				{
					System.Windows.Forms.MessageBox.Show("\"RALVAVAN Control Center\" has been launched in the System Tray. Look for the \"Red Tomato\" icon in the ower rigth corner of your screen. Right click it to see menu.");
				}
			}
			catch(Exception ex)
			{

				// An exception from the locks or from the running form is shown as a message; the
				// mutex is closed in finally either way.
				System.Windows.Forms.MessageBox.Show(ex.Message);
			}
			finally
			{
				processLock.Close();
			}
		}

		#endregion

		/// <summary>
		/// Handles the main form's Load event and auto-start the server.
		/// </summary>
		private void Form_Main_Load(object sender, System.EventArgs e)
		{
			// Load runs at startup and again from the Ok button and from Select a Server, so each
			// step here must tolerate repeats. updateServerList comes first because it merges
			// entries into UserSetting.servers and saves them before loadSettings reads the file
			// and the list is refilled.
			createIconMenuStructure();
			updateServerList();
			loadSettings();

			//
			// Update server list box
			//
			IDictionaryEnumerator en = UserSetting.servers.GetEnumerator();

			// Clear removes the columns as well as the items, so the single column is added back
			// each time. Each item shows the nickname and keeps the URL key in Tag, which connect,
			// remove and rename look up; items sort by nickname.
			listView1.Clear();
			listView1.Columns.Add("Server Nicknames",296,HorizontalAlignment.Left);
			while(en.MoveNext())
			{
				ListViewItem i = new ListViewItem();


				i.Text = en.Value.ToString();
				i.Tag = en.Key;

				listView1.Items.Add(i);

			}

			//
			// Intial Check
			//
			if (isFirstLoad)
			{
				isFirstLoad = false;
				this.Visible = false;
				// A saved URL that is still in the list is reconnected silently, with the browser
				// hidden. If no server was saved but the list has entries, this window is shown
				// and asks for a choice. A saved URL that is no longer listed triggers neither.
				if (currentServerURL!=null && currentServerURL != "" && currentServerURL.ToLower() != "[not selected]")
				{
					if (UserSetting.servers.ContainsKey(currentServerURL))
					{
						SetServer(currentServerURL);
						form_browser.Visible = false;
					}
				}
				else
						if (listView1.Items.Count > 0)
						{
							this.Visible = true;
							System.Windows.Forms.MessageBox.Show("You have not select an RALVAVAN server. Please select a server from the list (in the small green dialogbox).");
						}
			}

			//
			// Update check box (Load runs again from Ok and Select a Server: one handler only)
			//
			checkBox_popup.CheckStateChanged-=new EventHandler(checkBox_popup_CheckStateChanged);
			checkBox_popup.CheckStateChanged+=new EventHandler(checkBox_popup_CheckStateChanged);
			UserSetting.loadSettingFromFile();
			// The flag counts as on if it contains "true" in any case; any other value hides this
			// window with zero opacity and keeps it out of the taskbar. Setting Checked here can
			// fire the handler just attached, which writes the same value back to file.
			if (UserSetting.autoPopupServerList.ToLower().IndexOf("true") > -1)
			{
				checkBox_popup.Checked = false;
				this.ShowInTaskbar = true;
				this.Opacity = 100;
			}
			else
			{
				checkBox_popup.Checked = true;
				this.ShowInTaskbar = false;
				this.Opacity = 0;
			}
		}

		private static string mutexName = "B6F0A0B4-098A-435c-9455-C8BBE7FA6FAA";
		/// <summary>
		/// Static, so the startup reconnect in Form_Main_Load happens only once per process,
		/// however often Load runs.
		/// </summary>
		private static bool isFirstLoad = true;


		/// <summary>
		/// Updates the notify icon's menu structure.
		/// </summary>
		public void createIconMenuStructure()
		{
			string programFilesPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles);

			notifyIcon1.Text="Right-click me!";
			notifyIcon1.Visible=true;
	
		}

		#region Core routines
		/// <summary>
		/// Connects only when exactly one row is selected, using that row's Tag URL as stored in
		/// the list.
		/// </summary>
		private void SetServer(object sender, System.EventArgs e)
		{
			// must only select one server
			if (listView1.SelectedItems.Count == 1)
			{
				string url = listView1.SelectedItems[0].Tag.ToString();
				SetServer(url);
			}

		}

		private void SetServer(string url)
		{
			
			if (!url.EndsWith("/"))
			{
				url = url + "/";
			}
			if (url == "" || url == null || !url.ToLower().StartsWith("http")) return;
			string browserParameter = "";

			if (url.ToLower().IndexOf("http://localhost:7756/") > -1) return;
			
			browserParameter = url + "admin/";
				
			// Live Server
			currentServerURL = browserParameter;


			// start 0705300141 - supprt locsl ralvavan servers types , eg mssql2005 nad paradox

			Ralvavan.WebServices.RalvavanTypes webList = new Ralvavan.WebServices.RalvavanTypes();

			// Stays none unless a listed site matches. The match uses the URL with its trailing
			// slash but without "admin/".
			Ralvavan.Config.Registry2.currentServerType = Ralvavan.SQL.sqlTypes.none;  //#default

			foreach (Ralvavan.WebServices.RalvavanTypes.webList list in webList.info)
			{
				// find local server in the list
				if (list.site.ToLower() == url.ToLower())
				{
					Ralvavan.Config.Registry2.currentServerType = Ralvavan.SQL.Names.stringToSqlTypes(list.engine);
					break;
				}
			}
			// The location goes under the key of the engine just set.
			Ralvavan.Config.Registry2.serverLocation = browserParameter;

			// end 0705300141


			form_browser.HideThumbnails();
			// The browser is given the admin address, not the plain server URL.
			form_browser.ConnectToServer(browserParameter);

			form_browser.Show();
			form_browser.Activate();
			
		}


		private void Form_Main_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{		
			if (System.Windows.Forms.Control.ModifierKeys == System.Windows.Forms.Keys.Control)
			{
				notifyIcon1.Visible = false;
				notifyIcon1.Dispose();
				for (int i=0; i< System.Diagnostics.Process.GetProcessesByName("ObroNix").Length;i++)
				{
					System.Diagnostics.Process aProc = System.Diagnostics.Process.GetProcessesByName("ObroNix")[i];
					aProc.Kill();
				}
				//
				// Kill RALVAVAN File Sync
				//
				for (int i=0; i< System.Diagnostics.Process.GetProcessesByName("Ralvavan File Sync").Length;i++)
				{
					System.Diagnostics.Process aProc = System.Diagnostics.Process.GetProcessesByName("Ralvavan File Sync")[i];
					aProc.Kill();
				}	
	
				//
				// Kill RALVAVAN Local Account Manager
				//
				for (int i=0; i< System.Diagnostics.Process.GetProcessesByName("LocalRalvavanAccounts").Length;i++)
				{
					System.Diagnostics.Process aProc = System.Diagnostics.Process.GetProcessesByName("LocalRalvavanAccounts")[i];
					aProc.Kill();
				}	
		
			}
			else
			{
				e.Cancel = true;
				this.Visible = false;
			}
		}

		private void button_addNewServer_Click(object sender, System.EventArgs e)
		{
			panel_newServer.Visible = true;	
		}

		/// <summary>
		/// Hiding the window here also saves, so the current server and the pop-up choice are
		/// written whenever the list is dismissed.
		/// </summary>
		private void button_done_Click(object sender, System.EventArgs e)
		{
			this.Visible = false;
			saveSettings();
		}

		private void listView1_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			// SelectedIndexChanged also fires when a selection is cleared. Then nothing is
			// connected, and the browser and the notebook are left as they are.
			if (listView1.SelectedItems.Count == 1)
			{
				textBox_selectedURL.Text = listView1.SelectedItems[0].Tag.ToString();

				// button_connect_Click does the lookup, the browser connect and the settings save;
				// this handler then updates the browser's server name, brings the browser forward
				// and closes any notebooks.
				button_connect_Click(sender, e);
				form_browser.updateServerName(textBox_selectedURL.Text);

				form_browser.Show();
				form_browser.Activate();

				//
				//  Kill notebook is existing
				//
				System.Diagnostics.Process [] noteBooks = System.Diagnostics.Process.GetProcessesByName("RalvavanNote");
				// The user is warned once before any notebook process is killed; a Kill that
				// throws stops the loop and leaves the remaining notebooks running.
				if (noteBooks.Length > 0) System.Windows.Forms.MessageBox.Show("RALVAVAN is switching to a different server. \nRALVAVAN Notebook will be closed. You can relaunch it again from \nRALVAVAN at the System Tray (Lower right of Task bar).");


				foreach (System.Diagnostics.Process p in noteBooks)
				{
					try
					{
						p.Kill();
					}
					catch
					{
						break;
					}
				}
			}
		}

		private void button2_Click(object sender, System.EventArgs e)
		{
			if (textBox_serverURL == null) {System.Windows.Forms.MessageBox.Show("Please enter server address (URL)"); return;}
			if (!textBox_serverURL.Text.StartsWith("http://") || textBox_serverURL.Text.Length<10)
			{
				System.Windows.Forms.MessageBox.Show("The server address is not a valid URL.");
				return;

			}
			if (!textBox_serverURL.Text.EndsWith("/"))
			{
				System.Windows.Forms.MessageBox.Show("Did you forget to end the adress (URL) with a \"/\"?");
				return;
			}
			if (textBox_serverName == null) {System.Windows.Forms.MessageBox.Show("Please enter server name."); return;}
			if (textBox_serverName != null && textBox_serverName.Text.Length < 1) {System.Windows.Forms.MessageBox.Show("Please enter server name."); return;}
				
			// A URL already in the list keeps one entry and gets the new nickname. URLs are kept
			// lower-cased, as connect, remove and rename look them up.
			textBox_serverURL.Text = textBox_serverURL.Text.ToLower();
			if (!UserSetting.servers.ContainsKey(textBox_serverURL.Text))
				UserSetting.servers.Add(textBox_serverURL.Text, textBox_serverName.Text);
			else
				UserSetting.servers[textBox_serverURL.Text] = textBox_serverName.Text;


			// Settings are written first because Load reads them back from file before it refills
			// the list.
			saveSettings();
			Form_Main_Load(sender, e);
			panel_newServer.Visible = false;
		}

		private void button3_Click(object sender, System.EventArgs e)
		{
			panel_newServer.Visible = false;	
		}

		private void button_RemoveServer_Click(object sender, System.EventArgs e)
		{
			if (listView1.SelectedItems.Count == 1)
			{
				// Keys are stored lower-cased, so the lower-cased Tag finds them.
				textBox_selectedURL.Text = listView1.SelectedItems[0].Tag.ToString().ToLower();
				if (UserSetting.servers.ContainsKey(textBox_selectedURL.Text))
				{
					UserSetting.servers.Remove(textBox_selectedURL.Text);
					textBox_selectedURL.Text = "";
					// The row is removed directly rather than by a reload, and the file is written
					// only when the key was found.
					listView1.Items.Remove(listView1.SelectedItems[0]);

					saveSettings();
				}
			}
			else
			{
				System.Windows.Forms.MessageBox.Show("Please select one of the above servers to be removed from the list.");
			}
		}

		/// <summary>
		/// With exactly one row selected and its lower-cased URL a known key, this connects, puts
		/// the nickname in label_currentServer and the lower-cased URL in its Tag for saveSettings,
		/// and closes any notebooks. Settings are saved on every call, even when no row was
		/// selected.
		/// </summary>
		private void button_connect_Click(object sender, System.EventArgs e)
		{
			if (listView1.SelectedItems.Count == 1)
			{
				textBox_selectedURL.Text = listView1.SelectedItems[0].Tag.ToString().ToLower();

				if (UserSetting.servers.ContainsKey(textBox_selectedURL.Text.ToLower()))
				{
					SetServer(sender, e);
					label_currentServer.Text = listView1.SelectedItems[0].Text;
					label_currentServer.Tag = textBox_selectedURL.Text.ToLower();
					form_browser.updateServerName(textBox_selectedURL.Text);
					// Retrieve real url from the original string
					textBox_selectedURL.Text = listView1.SelectedItems[0].Tag.ToString();

					form_browser.Show();
					form_browser.Activate();

					//
					//  Kill notebook is existing
					//
					System.Diagnostics.Process [] noteBooks = System.Diagnostics.Process.GetProcessesByName("RalvavanNote");
					if (noteBooks.Length > 0) System.Windows.Forms.MessageBox.Show("RALVAVAN is switching to a different server. \nRALVAVAN Notebook will be closed. You can relaunch it again from \nRALVAVAN at the System Tray (Lower right of Task bar).");
			

					foreach (System.Diagnostics.Process p in noteBooks)
					{
						try
						{
							p.Kill();
						}
						catch
						{
							// As in the selection handler, the first Kill that throws ends the
							// loop.
							break;
						}
					}

				}
			}
			else
			{
				System.Windows.Forms.MessageBox.Show("Please select ONE of the servers to connect.");
			}

			saveSettings();
		}

		private void panel1_Paint(object sender, System.Windows.Forms.PaintEventArgs e)
		{

		}

		private void listView1_AfterLabelEdit(object sender, System.Windows.Forms.LabelEditEventArgs e)
		{
			// Label is null when the edit was cancelled or left unchanged; the stored nickname
			// then stays as it was.
			if (e.Label == null) return;

			if (listView1.SelectedItems.Count == 1 && UserSetting.servers.ContainsKey(listView1.SelectedItems[0].Tag.ToString().ToLower()))
			{
				string newLabel = e.Label;
				// An empty nickname is refused, and the row keeps its old text.
				if  (newLabel == "") { e.CancelEdit=true; return; }

				UserSetting.servers[listView1.SelectedItems[0].Tag.ToString().ToLower()]=newLabel;

				saveSettings();
			}
		}
		#endregion

		#region User DataBase

		public void saveSettings()
		{
			// The label counts as a current server only once it no longer reads "[not selected]".
			// Otherwise the saved name is reset to "[not selected]" and the URL to empty, which
			// the first Load treats as no server chosen.
			if (label_currentServer != null && label_currentServer.Text != "[not selected]" && label_currentServer.Tag.ToString()!="" && label_currentServer.Tag.ToString() !="")
			{
				UserSetting.CurrentServerName = label_currentServer.Text;
				UserSetting.CurrentServerURL = label_currentServer.Tag.ToString().ToLower();

			}
			else
			{
				UserSetting.CurrentServerName = "[not selected]";
				UserSetting.CurrentServerURL = "";
			}

			//
			// Update check box
			//
			UserSetting.autoPopupServerList = (checkBox_popup.Checked == true) ? "false" : "true";

			UserSetting.saveSettingToFile();
		}

		#endregion

		#region Local Service

		private void updateServerList()
		{
			// start 0510292242
			UserSetting.loadSettingFromFile();
			// Local sites are merged only when the web server executable is found; the online
			// entry below is added either way.
			if (isUltiCassiniPresent())
			{
				try
				{
				
					//
					// erase old information
					//
					IDictionaryEnumerator en1 = UserSetting.servers.GetEnumerator();
					ArrayList toBeDeleted = new ArrayList();
					while(en1.MoveNext())
					{
						// Entries are picked by nickname, not URL: any nickname containing "local:
						// on this computer-" in any case is dropped so it can be rebuilt from the
						// current site list. Their keys are collected first and removed only after
						// the enumeration ends.
						if (en1.Value.ToString().ToLower().IndexOf("local: on this computer-")>-1)
						{
							toBeDeleted.Add(en1.Key);
						}
					}
					if (toBeDeleted.Count > 0)
					{
						foreach (object key in toBeDeleted)
						{
							UserSetting.servers.Remove(key);
						}
					}

					//
					// read from 
					//
					//			<site>http://localhost:7756/</site>
					//			<engine>MSSQL</engine>
					//			<status>1</status>
					//			<session>4FFMIE0G2DWAIDLAA88MH840</session>
					//			<accepting>1</accepting>
					//			<visitor>1</visitor>
					//			<SupportLevel>0</SupportLevel>
					//			<NewTagCloud>1</NewTagCloud>
					//		</info>
					//
					Ralvavan.WebServices.RalvavanTypes webList = new Ralvavan.WebServices.RalvavanTypes();
					if (webList.info != null)
					for (int i=0;i<webList.info.Length;i++)
					{
						// find local server in the list; one the user renamed is still there and keeps its name
						if (webList.info[i].site.ToLower().StartsWith("http:") && !UserSetting.servers.ContainsKey(webList.info[i].site.ToLower()))
						{
							// Keys are lower-cased like those the Ok button adds, and the nickname
							// is the prefix plus the engine, e.g. "Local: On this computer-MSSQL".
							UserSetting.servers.Add(webList.info[i].site.ToLower(), 
													"Local: On this computer-" + webList.info[i].engine);
						}
					}


				}
				catch (Exception)
				{
					// A failure anywhere in the merge shows one message. Entries removed before
					// the failure stay removed, and the online entry and the save below still run.
					System.Windows.Forms.MessageBox.Show("Error: RALVAVAN Web Services is not function properly. Error code#:SystemTrayIcon 0805310758.");
				}
			}

			// The fixed online entry is put back whenever it is missing, so removing it lasts only
			// until the next Load.
			if (!UserSetting.servers.ContainsKey("http://photoalbum.example/"))
			{
				UserSetting.servers.Add("http://photoalbum.example/", "Online: RALVAVAN Fun Album");
			}

			UserSetting.saveSettingToFile();
			// end 0510292242

		}

		public void loadSettings()
		{
			UserSetting.loadSettingFromFile();
			// The current server is copied only when the list has entries; otherwise the label and
			// the fields keep their values.
			if (UserSetting.servers.Count > 0)
			{
				try
				{
					label_currentServer.Text = UserSetting.CurrentServerName;
					label_currentServer.Tag = UserSetting.CurrentServerURL;
					currentServerName = UserSetting.CurrentServerName;
					currentServerURL = UserSetting.CurrentServerURL;

				}
				catch (Exception ex)
				{
					System.Windows.Forms.MessageBox.Show(ex.Message);
				}
			}
		}

		#endregion

		#region Registry Operations

		/// <summary>
		/// Detects the local web server only by a fixed executable path under Program Files; it
		/// does not check whether the server runs.
		/// </summary>
		public bool isUltiCassiniPresent()
		{
			bool result = false;

			string programFilesPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles);
			string cassiniLocation = programFilesPath + @"\UltiDev\Cassini Web Server for ASP.NET 2.0\UltiDevCassinWebServer2.exe";

			if (System.IO.File.Exists(cassiniLocation))
			{
				result = true;
			}


			return result;
		}

		/// <summary>
		/// Returns true only when both registry subkeys under LocalMachine open; if either is
		/// missing, the result is false.
		/// </summary>
		public bool isIISPresent()
		{
			//
			// Check if IIS installed, (namely server+asp.net)
			//
			Microsoft.Win32.RegistryKey RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\InetStp");
			Microsoft.Win32.RegistryKey RegKeyASPNET = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\ASP.NET");

			if (RegKey != null && RegKeyASPNET != null)
			{
				return true;
			}
			return false;

		}
		#endregion

		
		/// <summary>
		/// A double-click connects the single selected row, which a click already does through
		/// SelectedIndexChanged.
		/// </summary>
		private void listView1_DoubleClick(object sender, EventArgs e)
		{
			if (listView1.SelectedItems.Count == 1)
			{
				button_connect_Click(sender, e);
			}
		}

		/// <summary>
		/// Double-clicking the tray icon brings up the browser, not this list window.
		/// </summary>
		private void notifyIcon1_MouseDoubleClick(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			form_browser.Show();
			form_browser.Activate();
		}

		/// <summary>
		/// Looks first next to this executable and then under the client location from Registry2.
		/// That path is joined without a separator, so it must end with one. If neither file
		/// exists, the user is told.
		/// </summary>
		private void toolStripMenuItem1_notebook_Click(object sender, EventArgs e)
		{
			string exePath = System.Windows.Forms.Application.StartupPath + @"\";
			string exeNotePath = exePath + @"ralvavannote.exe";
	
			if (System.IO.File.Exists(exeNotePath))
			{
				System.Diagnostics.Process proc = new System.Diagnostics.Process();
				proc.StartInfo.FileName = exeNotePath;
				proc.Start();
				return;
			};

			exePath = Ralvavan.Config.Registry2.clientLocation;
			exeNotePath = exePath + @"ralvavannote.exe";
			if (System.IO.File.Exists(exeNotePath))
			{
				System.Diagnostics.Process proc = new System.Diagnostics.Process();
				proc.StartInfo.FileName = exeNotePath;
				proc.Start();
				return;
			}

			System.Windows.Forms.MessageBox.Show("Cannot find RALVAVAN Notes in current executable folder nor in the client folder as indicated in the registry. Did you install RALVAVAN Notebook?");
	
		}

		private void fileHistoryAndSynchronizationToolStripMenuItem_Click(object sender, EventArgs e)
		{
			launchRALVAVANFileSync(true);
		}

		/// <summary>
		/// A show value of false passes the "noshow" argument. Any launch error is swallowed, so a
		/// missing file fails without a message.
		/// </summary>
		private void launchRALVAVANFileSync(bool show)
		{
			string exePath = System.Windows.Forms.Application.StartupPath + @"\";
			string exeSyncPath = exePath + "Ralvavan File Sync.exe";
			if (show)
			{
				try
				{
					System.Diagnostics.Process.Start(exeSyncPath);
				}
				catch{}
			}
			else
			{
				try
				{
					System.Diagnostics.Process.Start(exeSyncPath, "noshow");
				}
				catch{}
			}

		}

		/// <summary>
		/// Starts the sync program by its bare file name with a "quit" argument; which file runs
		/// depends on how that name is resolved, and errors are ignored.
		/// </summary>
		private void quitRALVAVANFileSync()
		{
			string programFilesPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles);

			string exeSyncPath = "Ralvavan File Sync.exe";
			try
			{
				System.Diagnostics.Process.Start(exeSyncPath, "quit");
			}
			catch {}
		}

		private void selectServerToolStripMenuItem_Click(object sender, EventArgs e)
		{
		
		}

		private void contextMenuStrip1_Opening(object sender, System.ComponentModel.CancelEventArgs e)
		{
		
		}

		/// <summary>
		/// If the saved current server is still in the list, this reconnects to it through
		/// SetServer; otherwise it shows this list window so a server can be chosen. The browser is
		/// brought forward in every case.
		/// </summary>
		private void toolStripMenuItem1_browser_Click(object sender, EventArgs e)
		{
			if (label_currentServer.Tag != null)
			{
				if (UserSetting.servers.ContainsKey(label_currentServer.Tag.ToString().ToLower()))
				{
					currentServerURL = label_currentServer.Tag.ToString();
					this.SetServer(currentServerURL);
				}
				else
				{
					this.Show();
					this.Activate();
				}

			}
			else
			{
				this.Show();
				this.Activate();
			}

			form_browser.Refresh();
			form_browser.Show();
			form_browser.Activate();
		}

		private void quitToolStripMenuItem_Click(object sender, EventArgs e)
		{
			DialogResult userConfirm = System.Windows.Forms.MessageBox.Show("If you exit now, your file history as well as synchronization to Magic Folders will stop and no longer be updated. Do you still want to exit RALVAVAN?", 
				"Exit RALVAVAN",
				MessageBoxButtons.YesNo);

			// Only No cancels the quit; Yes goes on to close everything.
			if (userConfirm == DialogResult.No) return;

			// Disposing the icon first removes it from the tray at once. Application.Exit then
			// raises FormClosing with ApplicationExitCall, which runs kill_RalvavanProcesses again.
			this.notifyIcon1.Dispose();

			this.kill_RalvavanProcesses();

			System.Windows.Forms.Application.Exit();
		}

		/// <summary>
		/// An invalid license opens the license form restored, in front and with its timer running;
		/// a valid one hides the form and refreshes the menu text.
		/// </summary>
		private void activateLicenseToolStripMenuItem_Click(object sender, EventArgs e)
		{
			if (!licenseform.isValidLicense())
			{
				licenseform.Visible = true;
				licenseform.timer.Enabled = true;
				licenseform.Activate();
				licenseform.WindowState = FormWindowState.Normal;
			}
			else
			{
				licenseform.Visible = false;
				licenseform.timer.Enabled = false;
				activateLicenseToolStripMenuItem.Text = "License to:" + licenseform.grantedTo();
			}
		
		}

		private void loginToolStripMenuItem_Click(object sender, System.EventArgs e)
		{
			
			// Reruns Load to refresh the list and settings, then forces the window visible, in the
			// taskbar and opaque. This overrides the hidden state that Load sets when pop-up is
			// off.
			Form_Main_Load(this, e);
			
			this.Visible = true;
			this.ShowInTaskbar = true;
			this.Opacity = 100;

			this.Activate();
		}

		private void manageLocalAccountsToolStripMenuItem_Click(object sender, EventArgs e)
		{
			string programFilesPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles);
			// Launched only if present at this fixed path under Program Files; start errors are
			// ignored.
			string manageUsersPath = programFilesPath + @"\Ralvavan\One Album Server\Tools\Manage Users\PSUmgr.exe";

			if (System.IO.File.Exists(manageUsersPath))
			{
				try
				{
					System.Diagnostics.Process.Start(manageUsersPath);
				}
				catch {}
			}

		}

		private void toolBoxToolStripMenuItem_Click(object sender, EventArgs e)
		{
			// Shows the browser's toolbox panel; the browser window itself is not shown here.
			form_browser.toolboxPanel.Visible = true;
			form_browser.toolboxPanel.Show();
			form_browser.toolboxPanel.Activate();


		}

	}
}
