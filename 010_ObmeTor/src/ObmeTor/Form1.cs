/*
 * Drives a normally hidden window that lists the files and folders recorded by the first file
 * watcher in the shared userSetting. It also searches that history or a chosen database account,
 * edits the watched folders and their file types, and passes an old and a new folder path to a
 * background replace operation. Files reported through ObmeTor.AddFileNodesEvent are queued in
 * NodeList and sent to the selected account by a 2-second timer that restarts on each report, so a
 * burst of changes goes out as one batch under a static mutex. A TCP remoting channel that accepts
 * local callers only registers SingleCall objects whose static events show, hide or close this
 * form, and the handlers move onto the UI thread. Settings sit in the static userSetting, and most
 * combo changes write them to configFileName at once; closing from the title bar only hides the
 * window.
 */
#region Using directives

using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Diagnostics;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using System.Timers;
using RALVAVAN;
using RALVAVAN.ColumnSorter.FileWatch;
using Ralvavan.SQL;
using IconHandler;
using MagicFolder_2in1;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Tcp;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels.Http;
using ElvaLio;


#endregion



namespace ObmeTor
{
	/// <summary>
	/// Summary description for Form1.
	/// </summary>
	/// 	
	[PermissionSet(SecurityAction.Demand, Name="FullTrust")]
	[ComVisible(true)]
	
	public class Form1 : System.Windows.Forms.Form
	{
		
		/// <summary>
		/// Serialises uploads of the queued nodes. It is created on the first timer tick that has
		/// work and is held while ELVETIA.SQLTalk.upLoadMagicFolders runs. It is unnamed, so it
		/// coordinates threads inside this process only, and being static it is shared by every
		/// Form1 instance.
		/// </summary>
		private static System.Threading.Mutex mutex_upLoadMagicFolders_AllAccounts;

        /// <summary>
        /// Target state for the check-all button, flipped on each click. True means the next pass
        /// checks every file type in the list for the selected folder; false unchecks them.
        /// </summary>
        private static bool allchecked = false;

		#region RALVAVAN code
		private System.Windows.Forms.ListView listView1;
		private System.Windows.Forms.ImageList imageList1;
		private System.Windows.Forms.Button refresh;
		private System.Windows.Forms.Button clearButton;
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.ContextMenu contextMenu2;
		private System.Windows.Forms.MenuItem copyMenu;
		private System.Windows.Forms.MenuItem menuItemOpen;
		private System.Windows.Forms.ToolTip toolTip1;
		private System.Windows.Forms.ListView listView2;
		private System.Windows.Forms.ImageList imageList2;
		/// <summary>
		/// Which list the mouse is over: 2 for listView1, 3 for listView2, and 0 after leaving
		/// either. mouseFrom keeps the list that was left last.
		/// </summary>
		private static int mouseTo;
		private System.Windows.Forms.Label label1;
        private TextBox SearchBox;
        private MenuItem menuItemFindTarget;
        private ContextMenu contextMenu1;
        private MenuItem menuItemOpen2;
        private MenuItem menuItemCopy2;
		/// <summary>
		/// Results of the last database search. Picking a folder in listView2 while search mode is
		/// on re-filters these through showFiles without querying again. worker2_RunWorkerCompleted
		/// replaces them after each search.
		/// </summary>
		private ArrayList magicSearch = new ArrayList();
		private CheckBox checkBoxSearch;
		private GroupBox groupBox1;
		private GroupBox groupBox2;
        private Label label2;
        private ComboBox databaseSelection;
        private TabControl tabControl_FolderMove;
        private TabPage tabPage1;
        private TabPage tabPage2;
        private Button buttonSearch;
        private GroupBox groupBox3;
        private Label label3;
        private Label label4;
        private Label label5;
        private CheckedListBox checkedListBox_WatchFolders;
        private CheckedListBox checkedListBox_WatchFileTypes;
        private GroupBox groupBox4;
        private Button button_AddWatchTypes;
        private Button button_AddWatchFolders;
        private Button button_RemoveWatcherFolders;
        /// <summary>
        /// Comparers installed as the ListViewItemSorter of listView1 and listView2 in the
        /// constructor. Column clicks change their SortColumn and Order, and every refill resets
        /// them to column 1 ascending.
        /// </summary>
        private ListViewColumnSorter lvwColumnSorter = new ListViewColumnSorter();
        private ListViewColumnSorter lvwColumnSorter2 = new ListViewColumnSorter();
        private Panel panel_fileExtensionAdd;
        private Label label6;
        private Label label7;
        private Button button1;
        private TextBox textBox_FileExtensionAdd;
        private CheckBox checkBox_RemoveFileExtensions;
        private Button buttonActivate;
        private Form2 form2 = new Form2();
        private FolderBrowserDialog folderBrowserDialog1;
        private Button button_Pause;
        private Button button2;
        private Label label8;
        /// <summary>
        /// Maps an extension, or "" for folders, to its index in imageList1, so fetchSmallIcon
        /// loads each icon once and then reuses it.
        /// </summary>
        private Hashtable imageTable = new Hashtable();
        private ComboBox comboBox_MagicFolder_Syn;
        private Label label9;
        private GroupBox groupBox_MagicSearch;
        private RadioButton radioButton_Files;
        private RadioButton radioButton_Web;
        private RadioButton radioButton_All;
        private Label label10;
        private Button button_Hide;
        private PictureBox pictureBox_redArrow;
        private Panel panel_redArrow_text;
        private RichTextBox richTextBox_redArrowText;
        private ComboBox combox_sqlEngineType;
        private ComboBox comboBox_SqlSelection;
        /// <summary>
        /// Pending file records waiting for upload. ObmeTor_AddFileNodesEvent fills it and the
        /// upload timer drains it on a thread-pool thread, so additions, snapshots and removals are
        /// done under lock (NodeList).
        /// </summary>
        private List<EnrollFiles> NodeList = new List<EnrollFiles>();
        private Button button_checkall;
        /// <summary>
        /// One-shot (AutoReset false) debounce timer for uploads. System.Timers.Timer raises
        /// Elapsed on a thread-pool thread, not on the UI thread.
        /// </summary>
        private static System.Timers.Timer Clock_MagicFolderUpload = new System.Timers.Timer();
        /// <summary>
        /// One-shot 5-second timer whose Elapsed handler re-runs showFileHistory. The constructor
        /// creates it disabled.
        /// </summary>
        private static System.Timers.Timer Clock = new System.Timers.Timer();
        private TabPage tabPage_FolderUpdate;
        private GroupBox groupBox5;
        private GroupBox groupBox6;
        private ComboBox comboBox_SQLType_UpdateFolder;
        private ComboBox comboBox_Account_UpdateFolder;
        private RichTextBox richTextBox1;
        private GroupBox groupBox7;
        private Button button4;
        private RichTextBox richTextBox_oldpath;
        private Label label11;
        private Button button_Update;
        private Label label12;
        private RichTextBox richTextBox_newpath;
        private GroupBox groupBox8;
        private RichTextBox richTextBox_processMessage;
        private ContextMenuStrip contextMenuStrip1;
        private ToolStripMenuItem copyToolStripMenuItem;
        private ProgressBar progressBar1;
        private System.ComponentModel.BackgroundWorker backgroundWorker1;
        private System.ComponentModel.BackgroundWorker backgroundWorker2;
        private Button button_UpdateCancel;
        private ProgressBar progressBar2;
        private Button button_searchCancel;
        /// <summary>
        /// Local remoting channel opened in the constructor. It stays null when the TcpChannel
        /// constructor throws, because that failure is swallowed.
        /// </summary>
        public TcpChannel chan;
        /// <summary>
        /// Set by a remote quit request just before Close. Form1_FormClosing reads it to save
        /// history and let the form close instead of hiding it.
        /// </summary>
        private bool remotingQuit;
        /// <summary>
        /// Process-wide settings, loaded from configFileName in Form1_Load. They hold the engine
        /// and account names for uploads and for searches, the watched folders with their file
        /// types, the file-type library and the file watchers whose history is shown.
        /// </summary>
        public static UserSetting userSetting = new UserSetting();
		#endregion

        /// <summary>
        /// Win32 call that brings the window with the given handle to the foreground.
        /// </summary>
        [DllImport("user32.dll", EntryPoint = "SetForegroundWindow")]
        public static extern bool SetForegroundWindow(IntPtr hWnd);

        /// <summary>
        /// Matches the bool parameter of FileSyncRemotable_showUIEvent, so that handler can
        /// re-invoke itself through Control.Invoke.
        /// </summary>
        private delegate void UISafeCallback(bool yes);

		/// <summary>
		/// Builds the controls, wires the timers and handlers, opens the remoting endpoint and
		/// leaves the form hidden. The combo handlers are attached after InitializeComponent, so
		/// designer text does not trigger them. Selections made later in Form1_Load do trigger
		/// them.
		/// </summary>
		public Form1()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();

			//
			// Config
            //
			listViewConfig();
            // Clock fires once, 5 seconds after it is enabled, and nothing runs until Enabled is
            // set to true.
            Clock.AutoReset = false;
            Clock.Interval = 5000;
            Clock.Elapsed += new System.Timers.ElapsedEventHandler(Clock_Elapsed);
            Clock.Enabled = false;
            //
            listView1.ListViewItemSorter = lvwColumnSorter;
            listView2.ListViewItemSorter = lvwColumnSorter2;
            this.checkedListBox_WatchFileTypes.SelectedIndexChanged += new EventHandler(checkedListBox_WatchFileTypes_SelectedIndexChanged);
            this.Activated +=new EventHandler(Form1_Activated);
            // With SingleCall a new remotable object is made for each call, so the form cannot
            // hold a reference to one. It listens to their static events instead. These handlers
            // run on remoting threads, which is why they check InvokeRequired.
            ElvaLio.FileSyncRemotable.showUIEvent += new ElvaLio.FileSyncRemotable.ShowUIDelegate(FileSyncRemotable_showUIEvent);
            ElvaLio.FileSyncRemotable.quitEvent += new ElvaLio.FileSyncRemotable.QuitDelegate(FileSyncRemotable_quitEvent);
            try
            {
                // With rejectRemoteRequests set, the channel accepts connections from this machine
                // only. Any failure here, for example the port already being taken, is swallowed,
                // and the service registrations below still run.
                IDictionary channelProperties = new Hashtable();
                channelProperties["port"] = RemotingClass.FileSyncRemotingPort;
                channelProperties["rejectRemoteRequests"] = true;
                chan = new TcpChannel(channelProperties, null, null);
                ChannelServices.RegisterChannel(chan, false);

            }
            catch
            {
            }
            // Both URIs, showUI and quit, expose the same type. With SingleCall, a new
            // FileSyncRemotable is created for each incoming call.
            RemotingConfiguration.RegisterWellKnownServiceType(typeof(ElvaLio.FileSyncRemotable), "showUI", WellKnownObjectMode.SingleCall);
            RemotingConfiguration.RegisterWellKnownServiceType(typeof(ElvaLio.FileSyncRemotable), "quit", WellKnownObjectMode.SingleCall);
            // The window stays hidden until a showUI request or another caller shows it.
            this.Visible = false;
            this.combox_sqlEngineType.SelectedIndexChanged += new EventHandler(combox_sqlEngineType_SelectedIndexChanged);    
            this.comboBox_SqlSelection.SelectedIndexChanged += new EventHandler(comboBox_SqlSelection_SelectedIndexChanged);
            this.comboBox_SQLType_UpdateFolder.SelectedIndexChanged += new EventHandler(comboBox_SQLType_UpdateFolder_SelectedIndexChanged);
            this.comboBox_MagicFolder_Syn.SelectedIndexChanged += new EventHandler(comboBox_MagicFolder_Syn_SelectedIndexChanged);
            this.databaseSelection.SelectedIndexChanged += new EventHandler(databaseSelection_SelectedIndexChanged);
            this.comboBox_Account_UpdateFolder.SelectedIndexChanged +=new EventHandler(comboBox_Account_UpdateFolder_SelectedIndexChanged);
            // Raised for each file the watcher reports. The handler feeds NodeList and restarts
            // the upload timer.
            ObmeTor.AddFileNodesEvent +=new ObmeTor.AddFileNodes(ObmeTor_AddFileNodesEvent);
            // Upload timer: one-shot, 2000 ms. ObmeTor_AddFileNodesEvent restarts it, so the
            // upload happens 2 seconds after the last report.
            Clock_MagicFolderUpload.AutoReset = false;
            Clock_MagicFolderUpload.Elapsed += new System.Timers.ElapsedEventHandler(Clock_MagicFolderUpload_Elapsed);
            Clock_MagicFolderUpload.Interval = 2000;
            System.Diagnostics.Process process = System.Diagnostics.Process.GetCurrentProcess();
            try { process.PriorityClass = ProcessPriorityClass.Normal; } catch { } // may be refused on Linux

        }

        /// <summary>
        /// Stores the update-folder account and engine into the search settings (SQLAccount_search,
        /// SQLType_search), the same fields databaseSelection writes. It returns without saving
        /// when either combo has no selection. In that case the account field may already be
        /// changed in memory but is not written to the file.
        /// </summary>
        private void comboBox_Account_UpdateFolder_SelectedIndexChanged(object sender, EventArgs e)
        {
            string database = comboBox_Account_UpdateFolder.SelectedItem == null ? null : comboBox_Account_UpdateFolder.SelectedItem.ToString();
            string engine = comboBox_SQLType_UpdateFolder.SelectedItem == null ? null : comboBox_SQLType_UpdateFolder.SelectedItem.ToString();
            if (database != null && database != "")
            {
                userSetting.SQLAccount_search = database;
            }
            else return;
            if (engine != null && engine != "")
            {
                userSetting.SQLType_search = engine;
            }
            else return;
            
            userSetting.saveSettingToFile(configFileName);
        }

        /// <summary>
        /// Changing the update-folder engine reloads its account list and shows the account combo,
        /// which the designer hides. updateSQLAccounts also reloads the search account list at the
        /// same time.
        /// </summary>
        private void comboBox_SQLType_UpdateFolder_SelectedIndexChanged(object sender, EventArgs e)
        {
            updateSQLAccounts();
            comboBox_Account_UpdateFolder.Visible = true;
        }

        /// <summary>
        /// This method, when timer fires up, uploads the MagicFolder infomation 
        /// that is kept in the NodeList to the seleced account.
        /// </summary>
        private void Clock_MagicFolderUpload_Elapsed(object sender, ElapsedEventArgs e)
        {
                        
            // Stops the timer for this pass. It is re-armed below only when the mutex cannot be
            // taken, or later by the next file report.
            Clock_MagicFolderUpload.Enabled = false;
           
            string acct = userSetting.SQLAccount;

            // Nothing is sent while no engine or account is chosen or the queue is empty. The
            // queued nodes then stay in NodeList until a later tick.
            if (userSetting.SQLType != null && userSetting.SQLType != "" && userSetting.SQLAccount != null 
                && userSetting.SQLAccount != "" && NodeList.Count > 0)
            {
                // Only the trimmed text before the first '(' is used as the account name. Example:
                // "Work (default)" becomes "Work"; a name without '(' is used as is.
                int offset = acct.IndexOf("(");
                if (offset > -1)
                {
                    acct = acct.Substring(0, offset).Trim();
                }

                // Created on first use with no initial owner.
                if (mutex_upLoadMagicFolders_AllAccounts == null)
                {
                    mutex_upLoadMagicFolders_AllAccounts = new System.Threading.Mutex(false);
                }
                // Waits up to 500 ms. If another upload still holds the mutex, the timer is
                // re-armed, so this batch is retried 2 seconds later instead of blocking the
                // thread-pool thread.
                if (!mutex_upLoadMagicFolders_AllAccounts.WaitOne(500, false))
                {
                    Clock_MagicFolderUpload.Enabled = true;
                    return;
                }
                else // can continue to upload.
                {
                    try
                    {
                        // Copies the pending nodes and removes them from NodeList once they are
                        // uploaded, so files reported during the upload start the next batch
                        // instead of being sent twice, and a failed upload keeps its nodes for it.
                        List<EnrollFiles> lst = new List<EnrollFiles>();
                        if (NodeList != null)
                        {
                            // The copy is taken under the lock, and the slow upload then runs
                            // without holding it, so reports from other threads can keep adding.
                            lock (NodeList) lst.AddRange(NodeList);
                        }
                        ELVETIA.SQLTalk.upLoadMagicFolders(userSetting.SQLType, acct, lst);
                        // Removes exactly the uploaded count from the front; nodes added during
                        // the upload sit behind them. Example: 3 nodes are copied, 2 more arrive,
                        // and RemoveRange(0, 3) leaves the 2 new ones queued.
                        lock (NodeList) NodeList.RemoveRange(0, lst.Count);
                    }
                    catch
                    {
                    }
                    finally
                    {
                        // Released in finally, so a failed upload, whose exception is swallowed
                        // above, does not make later ticks time out on the mutex. The release runs
                        // on the thread that acquired it, as Mutex requires.
                        mutex_upLoadMagicFolders_AllAccounts.ReleaseMutex();
                    }
                }
            }
        }

        /// <summary>
        /// Receiving a Magic File, add to the  NodeList then re-starts the timer (2 seconds)
        /// </summary>
        /// <param name="enFiles"></param>
        private void ObmeTor_AddFileNodesEvent(EnrollFiles enFiles)
        {
            // A null argument adds nothing but still restarts the timer below.
            if (enFiles != null)
            {
                lock (NodeList) NodeList.Add(enFiles);
            }

            // Debounce: if the timer is already counting, Stop then Start restarts the 2-second
            // wait. Example: reports at 0 s, 1.5 s and 3 s give one upload at about 5 s.
            if (!Clock_MagicFolderUpload.Enabled)
            {
                Clock_MagicFolderUpload.Enabled = true;
            }
            else
            {
                Clock_MagicFolderUpload.Stop();
                Clock_MagicFolderUpload.Start();
            }

        }

        /// <summary>
        /// Engine choice for searching: refills the account lists and shows the search account
        /// combo.
        /// </summary>
        private void comboBox_SqlSelection_SelectedIndexChanged(object sender, EventArgs e)
        {
            updateSQLAccounts();
            databaseSelection.Visible = true;
            
        }

        /// <summary>
        /// Engine choice for uploads: reloads the upload accounts and shows the red arrow next to
        /// the account combo until an account is picked.
        /// </summary>
        private void combox_sqlEngineType_SelectedIndexChanged(object sender, EventArgs e)
        {
            updateSQLAccountsFileSync();
            //if there are records
            pictureBox_redArrow.Visible = true;
            comboBox_MagicFolder_Syn.Visible = true;
           
        }

        void FileSyncRemotable_quitEvent()
        {
            // Arrives on a remoting thread: the form is closed on its own thread, as in
            // FileSyncRemotable_showUIEvent.
            if (this.InvokeRequired)
            {
                this.Invoke(new ElvaLio.FileSyncRemotable.QuitDelegate(FileSyncRemotable_quitEvent));
                return;
            }
            remotingQuit = true;
            Close();

        }

        /// <summary>
        /// Shows (true) or hides (false) the window on a remote request. From a remoting thread it
        /// re-enters itself on the UI thread through Invoke, which blocks the caller until the UI
        /// thread has run it.
        /// </summary>
        void FileSyncRemotable_showUIEvent(bool yes)
        {
            // This is a must. See https://docs.microsoft.com/en-us/dotnet/framework/winforms/controls/how-to-make-thread-safe-calls-to-windows-forms-controls
            if (this.InvokeRequired)
            {
                this.Invoke(new UISafeCallback(FileSyncRemotable_showUIEvent), new object[] { yes });
            }
            else // safe.
            {
                try
                {
                    // The lists are refilled before Show, so the window opens with current
                    // history, and Activate brings it to the front.
                    if (yes)
                    {
                        showFileHistory();
                        this.Show();
                        this.Activate();
                    }
                    else
                    {
                        this.Visible = false;
                    }
                }
                catch
                {
                    // A failure while showing is reported to the user here and is not thrown back
                    // to the remote caller.
                    MessageBox.Show("RALVAVAN File Sync. was inproperly terminated. Unable to execute this request. Please restart RALVAVAN.");
                }
            }
        }

        /// <summary>
        /// Runs each time the window becomes active and re-selects the saved accounts. If the
        /// upload account combo's text matches none of its items, as with its designer prompt, it
        /// switches to the Sync Options tab and shows the red arrow and its text so that an account
        /// gets chosen.
        /// </summary>
        private void Form1_Activated(object sender, EventArgs e)
        {
            updateAccountSelectionComboBox();
            //is database folders selected as upload destination?
            bool databaseFileSync = false;
            if (comboBox_MagicFolder_Syn.Items.Count > 0)
            {
                foreach (string itm in comboBox_MagicFolder_Syn.Items)
                {
                    if (comboBox_MagicFolder_Syn.Text == itm)
                    {
                        databaseFileSync = true;
                        break;
                    }
                }
            }
            if (!databaseFileSync)
            {
                tabControl_FolderMove.SelectedTab = tabPage2;
                tabPage2.Show();
                this.Activate();
                panel_redArrow_text.Visible = true;
                pictureBox_redArrow.Visible = true;
            }

        }

        /// <summary>
        /// Returns the imageList1 index of a small icon for a path, a bare extension such as ".doc"
        /// or a web address. Icons are cached in imageTable by extension, lowercased when it is
        /// taken from a path. Every folder shares the "" key, so the first folder's shell icon is
        /// reused for all later folders.
        /// </summary>
        public int fetchSmallIcon(string path)
        {

            // A web address is replaced by a name ending in .htm, so it gets the icon registered
            // for that extension.
            if (path.ToLower().StartsWith("http:"))
            {
                path = "xyz.htm";
            }

            SHFILEINFO info = new SHFILEINFO();
            string fileExtension = null;

            // Input starting with '.' is already an extension, e.g. ".pdf". Otherwise
            // Path.GetExtension is used, which gives "" for folders and for files without an
            // extension.
            if (path.StartsWith("."))
            {
                fileExtension = path;
            }
            else
            {
                fileExtension = Path.GetExtension(path).ToLower();
            }

            // Find out whether we already cached the icon of this type 
            if (imageTable.ContainsKey(fileExtension))
                // Get the index from the hashtable
                return (int)imageTable[fileExtension];

            // It’s not in our cache, so we have to read it from the file  
            // or directory (folders have no extensions) 
            try
            {
                // Check whether it's a file or a folder 
                if (fileExtension == "")
                {
                    // Get a handle to the small icon 
                    Win32.SHGetFileInfo(path, 0, ref info, (uint)Marshal.SizeOf(info),
                        Win32.SHGFI_ICON | Win32.SHGFI_SMALLICON);
                    // Get a copy of the icon
                    Icon icon = Icon.FromHandle(info.hIcon);
                    // Draw the icon in the ImageList 
                    imageList1.Images.Add(icon);
                }
                else
                {
                    // Files are looked up by their extension through IconHandler, not by their own
                    // path.
                    Icon icon = IconHandler.IconHandler.IconFromExtension(fileExtension, IconSize.Small); 

                    imageList1.Images.Add(icon);
                }

                // Record the index in our cache 
                imageTable.Add(fileExtension, imageList1.Images.Count - 1);
            }
            catch
            {
                // On failure it returns index 0 and caches nothing, so the next call for the same
                // extension tries again.
                return 0;
            }
            // Return the index 
            return (imageList1.Images.Count - 1);
        }



        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				if (components != null) 
				{
					components.Dispose();
				}
				if (imageList1 != null)
				{
					imageList1.Dispose();
				}
				if (imageList2 != null)
				{
					imageList2.Dispose();
				}
			}
			base.Dispose(disposing);
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Form1));
            this.listView1 = new System.Windows.Forms.ListView();
            this.imageList1 = new System.Windows.Forms.ImageList(this.components);
            this.refresh = new System.Windows.Forms.Button();
            this.clearButton = new System.Windows.Forms.Button();
            this.contextMenu2 = new System.Windows.Forms.ContextMenu();
            this.menuItemOpen = new System.Windows.Forms.MenuItem();
            this.copyMenu = new System.Windows.Forms.MenuItem();
            this.menuItemFindTarget = new System.Windows.Forms.MenuItem();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.checkedListBox_WatchFileTypes = new System.Windows.Forms.CheckedListBox();
            this.listView2 = new System.Windows.Forms.ListView();
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.SearchBox = new System.Windows.Forms.TextBox();
            this.checkBoxSearch = new System.Windows.Forms.CheckBox();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.button_searchCancel = new System.Windows.Forms.Button();
            this.progressBar2 = new System.Windows.Forms.ProgressBar();
            this.groupBox_MagicSearch = new System.Windows.Forms.GroupBox();
            this.comboBox_SqlSelection = new System.Windows.Forms.ComboBox();
            this.databaseSelection = new System.Windows.Forms.ComboBox();
            this.label10 = new System.Windows.Forms.Label();
            this.radioButton_All = new System.Windows.Forms.RadioButton();
            this.radioButton_Web = new System.Windows.Forms.RadioButton();
            this.radioButton_Files = new System.Windows.Forms.RadioButton();
            this.buttonSearch = new System.Windows.Forms.Button();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.button_Hide = new System.Windows.Forms.Button();
            this.tabControl_FolderMove = new System.Windows.Forms.TabControl();
            this.tabPage1 = new System.Windows.Forms.TabPage();
            this.tabPage2 = new System.Windows.Forms.TabPage();
            this.button2 = new System.Windows.Forms.Button();
            this.button_Pause = new System.Windows.Forms.Button();
            this.buttonActivate = new System.Windows.Forms.Button();
            this.groupBox4 = new System.Windows.Forms.GroupBox();
            this.combox_sqlEngineType = new System.Windows.Forms.ComboBox();
            this.pictureBox_redArrow = new System.Windows.Forms.PictureBox();
            this.label9 = new System.Windows.Forms.Label();
            this.comboBox_MagicFolder_Syn = new System.Windows.Forms.ComboBox();
            this.groupBox3 = new System.Windows.Forms.GroupBox();
            this.button_checkall = new System.Windows.Forms.Button();
            this.panel_redArrow_text = new System.Windows.Forms.Panel();
            this.richTextBox_redArrowText = new System.Windows.Forms.RichTextBox();
            this.panel_fileExtensionAdd = new System.Windows.Forms.Panel();
            this.checkBox_RemoveFileExtensions = new System.Windows.Forms.CheckBox();
            this.button1 = new System.Windows.Forms.Button();
            this.textBox_FileExtensionAdd = new System.Windows.Forms.TextBox();
            this.label6 = new System.Windows.Forms.Label();
            this.label7 = new System.Windows.Forms.Label();
            this.label8 = new System.Windows.Forms.Label();
            this.button_RemoveWatcherFolders = new System.Windows.Forms.Button();
            this.button_AddWatchTypes = new System.Windows.Forms.Button();
            this.button_AddWatchFolders = new System.Windows.Forms.Button();
            this.checkedListBox_WatchFolders = new System.Windows.Forms.CheckedListBox();
            this.label3 = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.label5 = new System.Windows.Forms.Label();
            this.tabPage_FolderUpdate = new System.Windows.Forms.TabPage();
            this.groupBox8 = new System.Windows.Forms.GroupBox();
            this.richTextBox_processMessage = new System.Windows.Forms.RichTextBox();
            this.groupBox7 = new System.Windows.Forms.GroupBox();
            this.button_UpdateCancel = new System.Windows.Forms.Button();
            this.progressBar1 = new System.Windows.Forms.ProgressBar();
            this.button_Update = new System.Windows.Forms.Button();
            this.label12 = new System.Windows.Forms.Label();
            this.richTextBox_newpath = new System.Windows.Forms.RichTextBox();
            this.button4 = new System.Windows.Forms.Button();
            this.groupBox6 = new System.Windows.Forms.GroupBox();
            this.comboBox_SQLType_UpdateFolder = new System.Windows.Forms.ComboBox();
            this.comboBox_Account_UpdateFolder = new System.Windows.Forms.ComboBox();
            this.richTextBox1 = new System.Windows.Forms.RichTextBox();
            this.groupBox5 = new System.Windows.Forms.GroupBox();
            this.label11 = new System.Windows.Forms.Label();
            this.richTextBox_oldpath = new System.Windows.Forms.RichTextBox();
            this.imageList2 = new System.Windows.Forms.ImageList(this.components);
            this.contextMenu1 = new System.Windows.Forms.ContextMenu();
            this.menuItemOpen2 = new System.Windows.Forms.MenuItem();
            this.menuItemCopy2 = new System.Windows.Forms.MenuItem();
            this.folderBrowserDialog1 = new System.Windows.Forms.FolderBrowserDialog();
            this.contextMenuStrip1 = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.copyToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.backgroundWorker1 = new System.ComponentModel.BackgroundWorker();
            this.backgroundWorker2 = new System.ComponentModel.BackgroundWorker();
            this.groupBox1.SuspendLayout();
            this.groupBox_MagicSearch.SuspendLayout();
            this.groupBox2.SuspendLayout();
            this.tabControl_FolderMove.SuspendLayout();
            this.tabPage1.SuspendLayout();
            this.tabPage2.SuspendLayout();
            this.groupBox4.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_redArrow)).BeginInit();
            this.groupBox3.SuspendLayout();
            this.panel_redArrow_text.SuspendLayout();
            this.panel_fileExtensionAdd.SuspendLayout();
            this.tabPage_FolderUpdate.SuspendLayout();
            this.groupBox8.SuspendLayout();
            this.groupBox7.SuspendLayout();
            this.groupBox6.SuspendLayout();
            this.groupBox5.SuspendLayout();
            this.contextMenuStrip1.SuspendLayout();
            this.SuspendLayout();
            // 
            // listView1
            // 
            this.listView1.AllowColumnReorder = true;
            this.listView1.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.listView1.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.listView1.FullRowSelect = true;
            this.listView1.Location = new System.Drawing.Point(450, 24);
            this.listView1.Name = "listView1";
            this.listView1.Size = new System.Drawing.Size(572, 357);
            this.listView1.SmallImageList = this.imageList1;
            this.listView1.TabIndex = 0;
            this.listView1.UseCompatibleStateImageBehavior = false;
            this.listView1.View = System.Windows.Forms.View.Details;
            this.listView1.DoubleClick += new System.EventHandler(this.listView1_DoubleClick);
            this.listView1.ItemCheck += new System.Windows.Forms.ItemCheckEventHandler(this.listView1_ItemCheck);
            this.listView1.MouseUp += new System.Windows.Forms.MouseEventHandler(this.listView1_MouseUp);
            this.listView1.MouseEnter += new System.EventHandler(this.listView1_MouseEnter);
            this.listView1.ColumnClick += new System.Windows.Forms.ColumnClickEventHandler(this.listView1_ColumnClick);
            this.listView1.ItemDrag += new System.Windows.Forms.ItemDragEventHandler(this.listView1_ItemDrag);
            this.listView1.MouseLeave += new System.EventHandler(this.listView1_MouseLeave);
            // 
            // imageList1
            // 
            this.imageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
            this.imageList1.ImageSize = new System.Drawing.Size(16, 16);
            this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
            // 
            // refresh
            // 
            this.refresh.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(128)))));
            this.refresh.Cursor = System.Windows.Forms.Cursors.Hand;
            this.refresh.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.refresh.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.refresh.Location = new System.Drawing.Point(8, 48);
            this.refresh.Name = "refresh";
            this.refresh.Size = new System.Drawing.Size(120, 23);
            this.refresh.TabIndex = 1;
            this.refresh.Text = "Refresh History";
            this.refresh.UseVisualStyleBackColor = false;
            this.refresh.Click += new System.EventHandler(this.refresh_Click);
            // 
            // clearButton
            // 
            this.clearButton.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(128)))));
            this.clearButton.Cursor = System.Windows.Forms.Cursors.Hand;
            this.clearButton.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.clearButton.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.clearButton.Location = new System.Drawing.Point(8, 80);
            this.clearButton.Name = "clearButton";
            this.clearButton.Size = new System.Drawing.Size(120, 23);
            this.clearButton.TabIndex = 2;
            this.clearButton.Text = "Clear History";
            this.clearButton.UseVisualStyleBackColor = false;
            this.clearButton.Click += new System.EventHandler(this.clearButton_Click);
            // 
            // contextMenu2
            // 
            this.contextMenu2.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
            this.menuItemOpen,
            this.copyMenu,
            this.menuItemFindTarget});
            this.contextMenu2.Popup += new System.EventHandler(this.contextMenu2_Popup);
            // 
            // menuItemOpen
            // 
            this.menuItemOpen.Index = 0;
            this.menuItemOpen.Shortcut = System.Windows.Forms.Shortcut.CtrlO;
            this.menuItemOpen.Text = "Open";
            this.menuItemOpen.Click += new System.EventHandler(this.menuItemOpen_Click);
            // 
            // copyMenu
            // 
            this.copyMenu.Index = 1;
            this.copyMenu.Shortcut = System.Windows.Forms.Shortcut.CtrlC;
            this.copyMenu.Text = "Copy";
            this.copyMenu.Click += new System.EventHandler(this.copyMenuItem_Click);
            // 
            // menuItemFindTarget
            // 
            this.menuItemFindTarget.Index = 2;
            this.menuItemFindTarget.Text = "Find Target";
            this.menuItemFindTarget.Click += new System.EventHandler(this.menuItemFindTarget_Click);
            // 
            // checkedListBox_WatchFileTypes
            // 
            this.checkedListBox_WatchFileTypes.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.checkedListBox_WatchFileTypes.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.checkedListBox_WatchFileTypes.Location = new System.Drawing.Point(864, 56);
            this.checkedListBox_WatchFileTypes.Name = "checkedListBox_WatchFileTypes";
            this.checkedListBox_WatchFileTypes.Size = new System.Drawing.Size(104, 180);
            this.checkedListBox_WatchFileTypes.TabIndex = 7;
            this.toolTip1.SetToolTip(this.checkedListBox_WatchFileTypes, "Select Folder on the left to see related file types.");
            this.checkedListBox_WatchFileTypes.ItemCheck += new System.Windows.Forms.ItemCheckEventHandler(this.checkedListBox_WatchFileTypes_ItemCheck);
            // 
            // listView2
            // 
            this.listView2.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)));
            this.listView2.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.listView2.FullRowSelect = true;
            this.listView2.Location = new System.Drawing.Point(150, 24);
            this.listView2.Name = "listView2";
            this.listView2.Size = new System.Drawing.Size(294, 357);
            this.listView2.TabIndex = 3;
            this.listView2.UseCompatibleStateImageBehavior = false;
            this.listView2.View = System.Windows.Forms.View.Details;
            this.listView2.MouseClick += new System.Windows.Forms.MouseEventHandler(this.listView2_MouseClick);
            this.listView2.MouseUp += new System.Windows.Forms.MouseEventHandler(this.listView2_MouseUp);
            this.listView2.MouseEnter += new System.EventHandler(this.listView2_MouseEnter);
            this.listView2.ColumnClick += new System.Windows.Forms.ColumnClickEventHandler(this.listView2_ColumnClick);
            this.listView2.ItemDrag += new System.Windows.Forms.ItemDragEventHandler(this.listView2_ItemDrag);
            this.listView2.MouseLeave += new System.EventHandler(this.listView2_MouseLeave);
            // 
            // label1
            // 
            this.label1.BackColor = System.Drawing.Color.Transparent;
            this.label1.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.label1.Location = new System.Drawing.Point(152, 8);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(282, 23);
            this.label1.TabIndex = 4;
            this.label1.Text = "1. Recent Folders: (Click to select a folder))";
            // 
            // label2
            // 
            this.label2.BackColor = System.Drawing.Color.Transparent;
            this.label2.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.label2.Location = new System.Drawing.Point(450, 8);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(273, 23);
            this.label2.TabIndex = 5;
            this.label2.Text = "2. Recent Files: (Right click a file to see menu)";
            // 
            // SearchBox
            // 
            this.SearchBox.AcceptsReturn = true;
            this.SearchBox.Location = new System.Drawing.Point(7, 51);
            this.SearchBox.Name = "SearchBox";
            this.SearchBox.Size = new System.Drawing.Size(120, 20);
            this.SearchBox.TabIndex = 6;
            this.SearchBox.TextChanged += new System.EventHandler(this.SearchBox_TextChanged);
            this.SearchBox.Click += new System.EventHandler(this.SearchBox_Click);
            this.SearchBox.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.SearchBox_KeyPress);
            // 
            // checkBoxSearch
            // 
            this.checkBoxSearch.BackColor = System.Drawing.Color.Transparent;
            this.checkBoxSearch.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.checkBoxSearch.Location = new System.Drawing.Point(8, 97);
            this.checkBoxSearch.Name = "checkBoxSearch";
            this.checkBoxSearch.Size = new System.Drawing.Size(146, 32);
            this.checkBoxSearch.TabIndex = 7;
            this.checkBoxSearch.Text = "Search Database";
            this.checkBoxSearch.UseVisualStyleBackColor = false;
            this.checkBoxSearch.CheckStateChanged += new System.EventHandler(this.checkBoxSearch_CheckStateChanged);
            // 
            // groupBox1
            // 
            this.groupBox1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(183)))), ((int)(((byte)(214)))), ((int)(((byte)(129)))));
            this.groupBox1.Controls.Add(this.button_searchCancel);
            this.groupBox1.Controls.Add(this.progressBar2);
            this.groupBox1.Controls.Add(this.groupBox_MagicSearch);
            this.groupBox1.Controls.Add(this.buttonSearch);
            this.groupBox1.Controls.Add(this.SearchBox);
            this.groupBox1.Controls.Add(this.checkBoxSearch);
            this.groupBox1.Location = new System.Drawing.Point(8, 8);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(136, 264);
            this.groupBox1.TabIndex = 8;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "Search Recent  File Names";
            // 
            // button_searchCancel
            // 
            this.button_searchCancel.BackColor = System.Drawing.SystemColors.Control;
            this.button_searchCancel.Cursor = System.Windows.Forms.Cursors.Hand;
            this.button_searchCancel.Enabled = false;
            this.button_searchCancel.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.button_searchCancel.Location = new System.Drawing.Point(8, 76);
            this.button_searchCancel.Name = "button_searchCancel";
            this.button_searchCancel.Size = new System.Drawing.Size(56, 23);
            this.button_searchCancel.TabIndex = 13;
            this.button_searchCancel.Text = "Cancel";
            this.button_searchCancel.UseVisualStyleBackColor = false;
            this.button_searchCancel.Visible = false;
            this.button_searchCancel.Click += new System.EventHandler(this.button_searchCancel_Click);
            // 
            // progressBar2
            // 
            this.progressBar2.Location = new System.Drawing.Point(5, 34);
            this.progressBar2.Name = "progressBar2";
            this.progressBar2.Size = new System.Drawing.Size(123, 8);
            this.progressBar2.TabIndex = 12;
            // 
            // groupBox_MagicSearch
            // 
            this.groupBox_MagicSearch.BackColor = System.Drawing.Color.Transparent;
            this.groupBox_MagicSearch.Controls.Add(this.comboBox_SqlSelection);
            this.groupBox_MagicSearch.Controls.Add(this.databaseSelection);
            this.groupBox_MagicSearch.Controls.Add(this.label10);
            this.groupBox_MagicSearch.Controls.Add(this.radioButton_All);
            this.groupBox_MagicSearch.Controls.Add(this.radioButton_Web);
            this.groupBox_MagicSearch.Controls.Add(this.radioButton_Files);
            this.groupBox_MagicSearch.Location = new System.Drawing.Point(5, 130);
            this.groupBox_MagicSearch.Name = "groupBox_MagicSearch";
            this.groupBox_MagicSearch.Size = new System.Drawing.Size(128, 129);
            this.groupBox_MagicSearch.TabIndex = 11;
            this.groupBox_MagicSearch.TabStop = false;
            this.groupBox_MagicSearch.Text = "Options";
            this.groupBox_MagicSearch.Visible = false;
            this.groupBox_MagicSearch.Enter += new System.EventHandler(this.groupBox5_Enter);
            // 
            // comboBox_SqlSelection
            // 
            this.comboBox_SqlSelection.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.comboBox_SqlSelection.Location = new System.Drawing.Point(3, 37);
            this.comboBox_SqlSelection.Name = "comboBox_SqlSelection";
            this.comboBox_SqlSelection.Size = new System.Drawing.Size(119, 21);
            this.comboBox_SqlSelection.TabIndex = 16;
            this.comboBox_SqlSelection.Text = "  [Select Engine]";
            // 
            // databaseSelection
            // 
            this.databaseSelection.ItemHeight = 13;
            this.databaseSelection.Location = new System.Drawing.Point(2, 64);
            this.databaseSelection.Name = "databaseSelection";
            this.databaseSelection.Size = new System.Drawing.Size(121, 21);
            this.databaseSelection.TabIndex = 3;
            this.databaseSelection.Text = "[Select An Account]";
            // 
            // label10
            // 
            this.label10.Location = new System.Drawing.Point(5, 18);
            this.label10.Name = "label10";
            this.label10.Size = new System.Drawing.Size(100, 23);
            this.label10.TabIndex = 15;
            this.label10.Text = "which account?";
            // 
            // radioButton_All
            // 
            this.radioButton_All.Location = new System.Drawing.Point(8, 108);
            this.radioButton_All.Name = "radioButton_All";
            this.radioButton_All.Size = new System.Drawing.Size(48, 24);
            this.radioButton_All.TabIndex = 14;
            this.radioButton_All.Text = "All";
            // 
            // radioButton_Web
            // 
            this.radioButton_Web.Location = new System.Drawing.Point(56, 89);
            this.radioButton_Web.Name = "radioButton_Web";
            this.radioButton_Web.Size = new System.Drawing.Size(64, 24);
            this.radioButton_Web.TabIndex = 13;
            this.radioButton_Web.Text = "Web";
            // 
            // radioButton_Files
            // 
            this.radioButton_Files.Checked = true;
            this.radioButton_Files.Location = new System.Drawing.Point(8, 88);
            this.radioButton_Files.Name = "radioButton_Files";
            this.radioButton_Files.Size = new System.Drawing.Size(48, 24);
            this.radioButton_Files.TabIndex = 12;
            this.radioButton_Files.TabStop = true;
            this.radioButton_Files.Text = "Files";
            // 
            // buttonSearch
            // 
            this.buttonSearch.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(128)))));
            this.buttonSearch.Cursor = System.Windows.Forms.Cursors.Hand;
            this.buttonSearch.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.buttonSearch.Location = new System.Drawing.Point(69, 75);
            this.buttonSearch.Name = "buttonSearch";
            this.buttonSearch.Size = new System.Drawing.Size(56, 23);
            this.buttonSearch.TabIndex = 8;
            this.buttonSearch.Text = "Search";
            this.buttonSearch.UseVisualStyleBackColor = false;
            this.buttonSearch.Click += new System.EventHandler(this.buttonSearch_Click);
            // 
            // groupBox2
            // 
            this.groupBox2.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(183)))), ((int)(((byte)(214)))), ((int)(((byte)(129)))));
            this.groupBox2.Controls.Add(this.button_Hide);
            this.groupBox2.Controls.Add(this.clearButton);
            this.groupBox2.Controls.Add(this.refresh);
            this.groupBox2.Location = new System.Drawing.Point(8, 278);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Size = new System.Drawing.Size(136, 108);
            this.groupBox2.TabIndex = 9;
            this.groupBox2.TabStop = false;
            // 
            // button_Hide
            // 
            this.button_Hide.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(224)))), ((int)(((byte)(224)))), ((int)(((byte)(224)))));
            this.button_Hide.Cursor = System.Windows.Forms.Cursors.Hand;
            this.button_Hide.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.button_Hide.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.button_Hide.Location = new System.Drawing.Point(43, 16);
            this.button_Hide.Name = "button_Hide";
            this.button_Hide.Size = new System.Drawing.Size(50, 23);
            this.button_Hide.TabIndex = 3;
            this.button_Hide.Text = "Done";
            this.button_Hide.UseVisualStyleBackColor = false;
            this.button_Hide.Click += new System.EventHandler(this.button_Hide_Click);
            // 
            // tabControl_FolderMove
            // 
            this.tabControl_FolderMove.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.tabControl_FolderMove.Appearance = System.Windows.Forms.TabAppearance.FlatButtons;
            this.tabControl_FolderMove.Controls.Add(this.tabPage1);
            this.tabControl_FolderMove.Controls.Add(this.tabPage2);
            this.tabControl_FolderMove.Controls.Add(this.tabPage_FolderUpdate);
            this.tabControl_FolderMove.ItemSize = new System.Drawing.Size(58, 21);
            this.tabControl_FolderMove.Location = new System.Drawing.Point(0, 0);
            this.tabControl_FolderMove.Name = "tabControl_FolderMove";
            this.tabControl_FolderMove.SelectedIndex = 0;
            this.tabControl_FolderMove.Size = new System.Drawing.Size(1038, 421);
            this.tabControl_FolderMove.TabIndex = 10;
            // 
            // tabPage1
            // 
            this.tabPage1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(204)))), ((int)(((byte)(255)))), ((int)(((byte)(153)))));
            this.tabPage1.Controls.Add(this.listView2);
            this.tabPage1.Controls.Add(this.listView1);
            this.tabPage1.Controls.Add(this.groupBox2);
            this.tabPage1.Controls.Add(this.groupBox1);
            this.tabPage1.Controls.Add(this.label2);
            this.tabPage1.Controls.Add(this.label1);
            this.tabPage1.Location = new System.Drawing.Point(4, 25);
            this.tabPage1.Name = "tabPage1";
            this.tabPage1.Size = new System.Drawing.Size(1030, 392);
            this.tabPage1.TabIndex = 0;
            this.tabPage1.Text = "Recent Files and Folders";
            // 
            // tabPage2
            // 
            this.tabPage2.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(217)))), ((int)(((byte)(132)))));
            this.tabPage2.Controls.Add(this.button2);
            this.tabPage2.Controls.Add(this.button_Pause);
            this.tabPage2.Controls.Add(this.buttonActivate);
            this.tabPage2.Controls.Add(this.groupBox4);
            this.tabPage2.Controls.Add(this.groupBox3);
            this.tabPage2.Location = new System.Drawing.Point(4, 25);
            this.tabPage2.Name = "tabPage2";
            this.tabPage2.Size = new System.Drawing.Size(1030, 392);
            this.tabPage2.TabIndex = 1;
            this.tabPage2.Text = "Sync Options";
            // 
            // button2
            // 
            this.button2.BackColor = System.Drawing.Color.LightSteelBlue;
            this.button2.Cursor = System.Windows.Forms.Cursors.Hand;
            this.button2.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.button2.Location = new System.Drawing.Point(880, 344);
            this.button2.Name = "button2";
            this.button2.Size = new System.Drawing.Size(96, 23);
            this.button2.TabIndex = 4;
            this.button2.Text = "Default Setting";
            this.button2.UseVisualStyleBackColor = false;
            this.button2.Click += new System.EventHandler(this.button2_Click);
            // 
            // button_Pause
            // 
            this.button_Pause.BackColor = System.Drawing.Color.LightSteelBlue;
            this.button_Pause.Cursor = System.Windows.Forms.Cursors.Hand;
            this.button_Pause.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.button_Pause.Location = new System.Drawing.Point(776, 344);
            this.button_Pause.Name = "button_Pause";
            this.button_Pause.Size = new System.Drawing.Size(96, 23);
            this.button_Pause.TabIndex = 3;
            this.button_Pause.Text = "Pause";
            this.button_Pause.UseVisualStyleBackColor = false;
            this.button_Pause.Click += new System.EventHandler(this.button_Pause_Click);
            // 
            // buttonActivate
            // 
            this.buttonActivate.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(128)))));
            this.buttonActivate.Cursor = System.Windows.Forms.Cursors.Hand;
            this.buttonActivate.Location = new System.Drawing.Point(456, 344);
            this.buttonActivate.Name = "buttonActivate";
            this.buttonActivate.Size = new System.Drawing.Size(120, 23);
            this.buttonActivate.TabIndex = 2;
            this.buttonActivate.Text = "Apply New Setting";
            this.buttonActivate.UseVisualStyleBackColor = false;
            this.buttonActivate.Click += new System.EventHandler(this.buttonActivate_Click);
            // 
            // groupBox4
            // 
            this.groupBox4.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(183)))), ((int)(((byte)(240)))), ((int)(((byte)(132)))));
            this.groupBox4.Controls.Add(this.combox_sqlEngineType);
            this.groupBox4.Controls.Add(this.pictureBox_redArrow);
            this.groupBox4.Controls.Add(this.label9);
            this.groupBox4.Controls.Add(this.comboBox_MagicFolder_Syn);
            this.groupBox4.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.groupBox4.Location = new System.Drawing.Point(16, 264);
            this.groupBox4.Name = "groupBox4";
            this.groupBox4.Size = new System.Drawing.Size(968, 64);
            this.groupBox4.TabIndex = 1;
            this.groupBox4.TabStop = false;
            this.groupBox4.Text = "Setup for synchronization  above Windows Folders with an RALVAVAN account:";
            // 
            // combox_sqlEngineType
            // 
            this.combox_sqlEngineType.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.combox_sqlEngineType.Location = new System.Drawing.Point(563, 10);
            this.combox_sqlEngineType.Name = "combox_sqlEngineType";
            this.combox_sqlEngineType.Size = new System.Drawing.Size(177, 21);
            this.combox_sqlEngineType.TabIndex = 15;
            this.combox_sqlEngineType.Text = "  [Select a Database Engine]";
            // 
            // pictureBox_redArrow
            // 
            this.pictureBox_redArrow.BackColor = System.Drawing.Color.Transparent;
            this.pictureBox_redArrow.Image = ((System.Drawing.Image)(resources.GetObject("pictureBox_redArrow.Image")));
            this.pictureBox_redArrow.InitialImage = ((System.Drawing.Image)(resources.GetObject("pictureBox_redArrow.InitialImage")));
            this.pictureBox_redArrow.Location = new System.Drawing.Point(778, -1);
            this.pictureBox_redArrow.Name = "pictureBox_redArrow";
            this.pictureBox_redArrow.Size = new System.Drawing.Size(182, 64);
            this.pictureBox_redArrow.TabIndex = 14;
            this.pictureBox_redArrow.TabStop = false;
            this.pictureBox_redArrow.Visible = false;
            // 
            // label9
            // 
            this.label9.BackColor = System.Drawing.Color.Transparent;
            this.label9.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label9.Location = new System.Drawing.Point(16, 24);
            this.label9.Name = "label9";
            this.label9.Size = new System.Drawing.Size(503, 40);
            this.label9.TabIndex = 1;
            this.label9.Text = "Any delete and rename events for files and folders in above checked folders will " +
                "be synchronized with all accounts. But create and modify events are updated only" +
                " to this specific account on the right:";
            // 
            // comboBox_MagicFolder_Syn
            // 
            this.comboBox_MagicFolder_Syn.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.comboBox_MagicFolder_Syn.Location = new System.Drawing.Point(579, 37);
            this.comboBox_MagicFolder_Syn.Name = "comboBox_MagicFolder_Syn";
            this.comboBox_MagicFolder_Syn.Size = new System.Drawing.Size(200, 21);
            this.comboBox_MagicFolder_Syn.TabIndex = 0;
            this.comboBox_MagicFolder_Syn.Text = "  [select an account]";
            // 
            // groupBox3
            // 
            this.groupBox3.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(217)))), ((int)(((byte)(132)))));
            this.groupBox3.Controls.Add(this.button_checkall);
            this.groupBox3.Controls.Add(this.panel_redArrow_text);
            this.groupBox3.Controls.Add(this.panel_fileExtensionAdd);
            this.groupBox3.Controls.Add(this.label8);
            this.groupBox3.Controls.Add(this.button_RemoveWatcherFolders);
            this.groupBox3.Controls.Add(this.button_AddWatchTypes);
            this.groupBox3.Controls.Add(this.button_AddWatchFolders);
            this.groupBox3.Controls.Add(this.checkedListBox_WatchFileTypes);
            this.groupBox3.Controls.Add(this.checkedListBox_WatchFolders);
            this.groupBox3.Controls.Add(this.label3);
            this.groupBox3.Controls.Add(this.label4);
            this.groupBox3.Controls.Add(this.label5);
            this.groupBox3.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.groupBox3.Location = new System.Drawing.Point(16, 8);
            this.groupBox3.Name = "groupBox3";
            this.groupBox3.Size = new System.Drawing.Size(976, 248);
            this.groupBox3.TabIndex = 0;
            this.groupBox3.TabStop = false;
            this.groupBox3.Text = "Setup for your  folder of interests:";
            // 
            // button_checkall
            // 
            this.button_checkall.BackColor = System.Drawing.Color.LightSteelBlue;
            this.button_checkall.Cursor = System.Windows.Forms.Cursors.Hand;
            this.button_checkall.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.button_checkall.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.button_checkall.Location = new System.Drawing.Point(858, 24);
            this.button_checkall.Name = "button_checkall";
            this.button_checkall.Size = new System.Drawing.Size(112, 23);
            this.button_checkall.TabIndex = 15;
            this.button_checkall.Text = "Check/Uncheck All";
            this.button_checkall.UseVisualStyleBackColor = false;
            this.button_checkall.Click += new System.EventHandler(this.button_checkall_Click);
            // 
            // panel_redArrow_text
            // 
            this.panel_redArrow_text.BackColor = System.Drawing.Color.Red;
            this.panel_redArrow_text.Controls.Add(this.richTextBox_redArrowText);
            this.panel_redArrow_text.Location = new System.Drawing.Point(627, 150);
            this.panel_redArrow_text.Name = "panel_redArrow_text";
            this.panel_redArrow_text.Size = new System.Drawing.Size(333, 91);
            this.panel_redArrow_text.TabIndex = 14;
            this.panel_redArrow_text.Visible = false;
            // 
            // richTextBox_redArrowText
            // 
            this.richTextBox_redArrowText.BackColor = System.Drawing.Color.White;
            this.richTextBox_redArrowText.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.richTextBox_redArrowText.Location = new System.Drawing.Point(9, 10);
            this.richTextBox_redArrowText.Name = "richTextBox_redArrowText";
            this.richTextBox_redArrowText.ReadOnly = true;
            this.richTextBox_redArrowText.Size = new System.Drawing.Size(313, 70);
            this.richTextBox_redArrowText.TabIndex = 0;
            this.richTextBox_redArrowText.Text = "Please select an RALVAVAN account as indicated by the red arrow. This account wil" +
                "l be synchronized with your Windows File activities.";
            // 
            // panel_fileExtensionAdd
            // 
            this.panel_fileExtensionAdd.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(128)))));
            this.panel_fileExtensionAdd.Controls.Add(this.checkBox_RemoveFileExtensions);
            this.panel_fileExtensionAdd.Controls.Add(this.button1);
            this.panel_fileExtensionAdd.Controls.Add(this.textBox_FileExtensionAdd);
            this.panel_fileExtensionAdd.Controls.Add(this.label6);
            this.panel_fileExtensionAdd.Controls.Add(this.label7);
            this.panel_fileExtensionAdd.Location = new System.Drawing.Point(658, 50);
            this.panel_fileExtensionAdd.Name = "panel_fileExtensionAdd";
            this.panel_fileExtensionAdd.Size = new System.Drawing.Size(200, 184);
            this.panel_fileExtensionAdd.TabIndex = 11;
            this.panel_fileExtensionAdd.Visible = false;
            this.panel_fileExtensionAdd.Paint += new System.Windows.Forms.PaintEventHandler(this.panel_fileExtensionAdd_Paint);
            // 
            // checkBox_RemoveFileExtensions
            // 
            this.checkBox_RemoveFileExtensions.BackColor = System.Drawing.Color.Transparent;
            this.checkBox_RemoveFileExtensions.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.checkBox_RemoveFileExtensions.Location = new System.Drawing.Point(16, 152);
            this.checkBox_RemoveFileExtensions.Name = "checkBox_RemoveFileExtensions";
            this.checkBox_RemoveFileExtensions.Size = new System.Drawing.Size(176, 32);
            this.checkBox_RemoveFileExtensions.TabIndex = 4;
            this.checkBox_RemoveFileExtensions.Text = "Check here to remove instead of add";
            this.checkBox_RemoveFileExtensions.UseVisualStyleBackColor = false;
            // 
            // button1
            // 
            this.button1.BackColor = System.Drawing.SystemColors.Control;
            this.button1.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.button1.Location = new System.Drawing.Point(64, 128);
            this.button1.Name = "button1";
            this.button1.Size = new System.Drawing.Size(75, 23);
            this.button1.TabIndex = 3;
            this.button1.Text = "OK";
            this.button1.UseVisualStyleBackColor = false;
            this.button1.Click += new System.EventHandler(this.button1_Click);
            // 
            // textBox_FileExtensionAdd
            // 
            this.textBox_FileExtensionAdd.Location = new System.Drawing.Point(16, 72);
            this.textBox_FileExtensionAdd.Name = "textBox_FileExtensionAdd";
            this.textBox_FileExtensionAdd.Size = new System.Drawing.Size(168, 22);
            this.textBox_FileExtensionAdd.TabIndex = 0;
            this.textBox_FileExtensionAdd.Text = "[enter file extension]";
            // 
            // label6
            // 
            this.label6.BackColor = System.Drawing.Color.Transparent;
            this.label6.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label6.Location = new System.Drawing.Point(16, 8);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(160, 48);
            this.label6.TabIndex = 1;
            this.label6.Text = "Enter new file extensions below to add, separate extensions by comma. ";
            // 
            // label7
            // 
            this.label7.BackColor = System.Drawing.Color.Transparent;
            this.label7.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label7.Location = new System.Drawing.Point(24, 104);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(160, 16);
            this.label7.TabIndex = 2;
            this.label7.Text = "Example: .doc , .mp3 , mpg";
            // 
            // label8
            // 
            this.label8.BackColor = System.Drawing.Color.Transparent;
            this.label8.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label8.Location = new System.Drawing.Point(760, 62);
            this.label8.Name = "label8";
            this.label8.Size = new System.Drawing.Size(96, 72);
            this.label8.TabIndex = 13;
            this.label8.Text = "Select a folder from left column,  then see its watched file types ----->>";
            // 
            // button_RemoveWatcherFolders
            // 
            this.button_RemoveWatcherFolders.BackColor = System.Drawing.Color.LightSteelBlue;
            this.button_RemoveWatcherFolders.Cursor = System.Windows.Forms.Cursors.Hand;
            this.button_RemoveWatcherFolders.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.button_RemoveWatcherFolders.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.button_RemoveWatcherFolders.Location = new System.Drawing.Point(184, 24);
            this.button_RemoveWatcherFolders.Name = "button_RemoveWatcherFolders";
            this.button_RemoveWatcherFolders.Size = new System.Drawing.Size(75, 23);
            this.button_RemoveWatcherFolders.TabIndex = 10;
            this.button_RemoveWatcherFolders.Text = "Remove";
            this.button_RemoveWatcherFolders.UseVisualStyleBackColor = false;
            this.button_RemoveWatcherFolders.Click += new System.EventHandler(this.button_RemoveWatcherFolders_Click);
            // 
            // button_AddWatchTypes
            // 
            this.button_AddWatchTypes.BackColor = System.Drawing.Color.LightSteelBlue;
            this.button_AddWatchTypes.Cursor = System.Windows.Forms.Cursors.Hand;
            this.button_AddWatchTypes.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.button_AddWatchTypes.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.button_AddWatchTypes.Location = new System.Drawing.Point(763, 137);
            this.button_AddWatchTypes.Name = "button_AddWatchTypes";
            this.button_AddWatchTypes.Size = new System.Drawing.Size(86, 35);
            this.button_AddWatchTypes.TabIndex = 9;
            this.button_AddWatchTypes.Text = "Add/Remove File Types";
            this.button_AddWatchTypes.UseVisualStyleBackColor = false;
            this.button_AddWatchTypes.Click += new System.EventHandler(this.button_AddWatchTypes_Click);
            // 
            // button_AddWatchFolders
            // 
            this.button_AddWatchFolders.BackColor = System.Drawing.Color.LightSteelBlue;
            this.button_AddWatchFolders.Cursor = System.Windows.Forms.Cursors.Hand;
            this.button_AddWatchFolders.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.button_AddWatchFolders.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.button_AddWatchFolders.Location = new System.Drawing.Point(104, 24);
            this.button_AddWatchFolders.Name = "button_AddWatchFolders";
            this.button_AddWatchFolders.Size = new System.Drawing.Size(75, 23);
            this.button_AddWatchFolders.TabIndex = 8;
            this.button_AddWatchFolders.Text = "Add";
            this.button_AddWatchFolders.UseVisualStyleBackColor = false;
            this.button_AddWatchFolders.Click += new System.EventHandler(this.button_AddWatchFolders_Click);
            // 
            // checkedListBox_WatchFolders
            // 
            this.checkedListBox_WatchFolders.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.checkedListBox_WatchFolders.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.checkedListBox_WatchFolders.Location = new System.Drawing.Point(24, 56);
            this.checkedListBox_WatchFolders.Name = "checkedListBox_WatchFolders";
            this.checkedListBox_WatchFolders.Size = new System.Drawing.Size(728, 180);
            this.checkedListBox_WatchFolders.TabIndex = 6;
            this.checkedListBox_WatchFolders.SelectedIndexChanged += new System.EventHandler(this.checkedListBox_WatchFolders_SelectedIndexChanged);
            this.checkedListBox_WatchFolders.ItemCheck += new System.Windows.Forms.ItemCheckEventHandler(this.checkedListBox_WatchFolders_ItemCheck);
            // 
            // label3
            // 
            this.label3.BackColor = System.Drawing.Color.Transparent;
            this.label3.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label3.Location = new System.Drawing.Point(746, 24);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(100, 23);
            this.label3.TabIndex = 0;
            this.label3.Text = "2. File Types:";
            // 
            // label4
            // 
            this.label4.BackColor = System.Drawing.Color.Transparent;
            this.label4.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label4.Location = new System.Drawing.Point(16, 24);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(80, 23);
            this.label4.TabIndex = 1;
            this.label4.Text = "1. Folders:";
            // 
            // label5
            // 
            this.label5.BackColor = System.Drawing.Color.Transparent;
            this.label5.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label5.ForeColor = System.Drawing.Color.Firebrick;
            this.label5.Location = new System.Drawing.Point(265, 18);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(464, 32);
            this.label5.TabIndex = 4;
            this.label5.Text = "! Important: Avoid selecting folders that are large, not personal and folders tha" +
                "t includes the System or the Programs Folders. Only works for harddrives that ar" +
                "e attached to this PC.";
            // 
            // tabPage_FolderUpdate
            // 
            this.tabPage_FolderUpdate.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(204)))), ((int)(((byte)(255)))), ((int)(((byte)(153)))));
            this.tabPage_FolderUpdate.Controls.Add(this.groupBox8);
            this.tabPage_FolderUpdate.Controls.Add(this.groupBox7);
            this.tabPage_FolderUpdate.Controls.Add(this.groupBox6);
            this.tabPage_FolderUpdate.Controls.Add(this.richTextBox1);
            this.tabPage_FolderUpdate.Controls.Add(this.groupBox5);
            this.tabPage_FolderUpdate.Location = new System.Drawing.Point(4, 25);
            this.tabPage_FolderUpdate.Name = "tabPage_FolderUpdate";
            this.tabPage_FolderUpdate.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage_FolderUpdate.Size = new System.Drawing.Size(1030, 392);
            this.tabPage_FolderUpdate.TabIndex = 2;
            this.tabPage_FolderUpdate.Text = "Folder Update";
            // 
            // groupBox8
            // 
            this.groupBox8.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(183)))), ((int)(((byte)(214)))), ((int)(((byte)(150)))));
            this.groupBox8.Controls.Add(this.richTextBox_processMessage);
            this.groupBox8.Location = new System.Drawing.Point(730, 39);
            this.groupBox8.Name = "groupBox8";
            this.groupBox8.Size = new System.Drawing.Size(289, 339);
            this.groupBox8.TabIndex = 17;
            this.groupBox8.TabStop = false;
            this.groupBox8.Text = "INFO";
            // 
            // richTextBox_processMessage
            // 
            this.richTextBox_processMessage.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(183)))), ((int)(((byte)(214)))), ((int)(((byte)(150)))));
            this.richTextBox_processMessage.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.richTextBox_processMessage.Location = new System.Drawing.Point(28, 40);
            this.richTextBox_processMessage.Name = "richTextBox_processMessage";
            this.richTextBox_processMessage.ReadOnly = true;
            this.richTextBox_processMessage.Size = new System.Drawing.Size(240, 278);
            this.richTextBox_processMessage.TabIndex = 17;
            this.richTextBox_processMessage.Text = "";
            // 
            // groupBox7
            // 
            this.groupBox7.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(183)))), ((int)(((byte)(214)))), ((int)(((byte)(129)))));
            this.groupBox7.Controls.Add(this.button_UpdateCancel);
            this.groupBox7.Controls.Add(this.progressBar1);
            this.groupBox7.Controls.Add(this.button_Update);
            this.groupBox7.Controls.Add(this.label12);
            this.groupBox7.Controls.Add(this.richTextBox_newpath);
            this.groupBox7.Controls.Add(this.button4);
            this.groupBox7.Location = new System.Drawing.Point(29, 242);
            this.groupBox7.Name = "groupBox7";
            this.groupBox7.Size = new System.Drawing.Size(686, 136);
            this.groupBox7.TabIndex = 13;
            this.groupBox7.TabStop = false;
            this.groupBox7.Text = "3. Update with new folder location";
            // 
            // button_UpdateCancel
            // 
            this.button_UpdateCancel.BackColor = System.Drawing.SystemColors.Control;
            this.button_UpdateCancel.Cursor = System.Windows.Forms.Cursors.Hand;
            this.button_UpdateCancel.Enabled = false;
            this.button_UpdateCancel.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.button_UpdateCancel.Location = new System.Drawing.Point(358, 107);
            this.button_UpdateCancel.Name = "button_UpdateCancel";
            this.button_UpdateCancel.Size = new System.Drawing.Size(56, 23);
            this.button_UpdateCancel.TabIndex = 19;
            this.button_UpdateCancel.Text = "Cancel";
            this.button_UpdateCancel.UseVisualStyleBackColor = false;
            this.button_UpdateCancel.Click += new System.EventHandler(this.button_UpdateCancel_Click);
            // 
            // progressBar1
            // 
            this.progressBar1.Location = new System.Drawing.Point(21, 47);
            this.progressBar1.Name = "progressBar1";
            this.progressBar1.Size = new System.Drawing.Size(645, 10);
            this.progressBar1.TabIndex = 18;
            // 
            // button_Update
            // 
            this.button_Update.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(128)))));
            this.button_Update.Cursor = System.Windows.Forms.Cursors.Hand;
            this.button_Update.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.button_Update.Location = new System.Drawing.Point(249, 107);
            this.button_Update.Name = "button_Update";
            this.button_Update.Size = new System.Drawing.Size(56, 23);
            this.button_Update.TabIndex = 15;
            this.button_Update.Text = "Update";
            this.button_Update.UseVisualStyleBackColor = false;
            this.button_Update.Click += new System.EventHandler(this.button5_Click);
            // 
            // label12
            // 
            this.label12.AutoSize = true;
            this.label12.Location = new System.Drawing.Point(30, 18);
            this.label12.Name = "label12";
            this.label12.Size = new System.Drawing.Size(463, 13);
            this.label12.TabIndex = 14;
            this.label12.Text = "Enter the NEW folder location  (for example, or c:\\Projects\\Project A, c:\\Home Wo" +
                "rk\\Math-New)";
            // 
            // richTextBox_newpath
            // 
            this.richTextBox_newpath.Location = new System.Drawing.Point(21, 63);
            this.richTextBox_newpath.Name = "richTextBox_newpath";
            this.richTextBox_newpath.Size = new System.Drawing.Size(646, 38);
            this.richTextBox_newpath.TabIndex = 10;
            this.richTextBox_newpath.Text = "";
            // 
            // button4
            // 
            this.button4.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(128)))));
            this.button4.Cursor = System.Windows.Forms.Cursors.Hand;
            this.button4.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.button4.Location = new System.Drawing.Point(182, 280);
            this.button4.Name = "button4";
            this.button4.Size = new System.Drawing.Size(56, 23);
            this.button4.TabIndex = 8;
            this.button4.Text = "Search";
            this.button4.UseVisualStyleBackColor = false;
            // 
            // groupBox6
            // 
            this.groupBox6.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(183)))), ((int)(((byte)(214)))), ((int)(((byte)(129)))));
            this.groupBox6.Controls.Add(this.comboBox_SQLType_UpdateFolder);
            this.groupBox6.Controls.Add(this.comboBox_Account_UpdateFolder);
            this.groupBox6.Location = new System.Drawing.Point(29, 49);
            this.groupBox6.Name = "groupBox6";
            this.groupBox6.Size = new System.Drawing.Size(516, 70);
            this.groupBox6.TabIndex = 11;
            this.groupBox6.TabStop = false;
            this.groupBox6.Text = "1. Select an account";
            // 
            // comboBox_SQLType_UpdateFolder
            // 
            this.comboBox_SQLType_UpdateFolder.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.comboBox_SQLType_UpdateFolder.Location = new System.Drawing.Point(21, 30);
            this.comboBox_SQLType_UpdateFolder.Name = "comboBox_SQLType_UpdateFolder";
            this.comboBox_SQLType_UpdateFolder.Size = new System.Drawing.Size(119, 21);
            this.comboBox_SQLType_UpdateFolder.TabIndex = 16;
            this.comboBox_SQLType_UpdateFolder.Text = "  [Select Engine]";
            // 
            // comboBox_Account_UpdateFolder
            // 
            this.comboBox_Account_UpdateFolder.ItemHeight = 13;
            this.comboBox_Account_UpdateFolder.Location = new System.Drawing.Point(165, 30);
            this.comboBox_Account_UpdateFolder.Name = "comboBox_Account_UpdateFolder";
            this.comboBox_Account_UpdateFolder.Size = new System.Drawing.Size(335, 21);
            this.comboBox_Account_UpdateFolder.TabIndex = 3;
            this.comboBox_Account_UpdateFolder.Text = "[Select An Account]";
            this.comboBox_Account_UpdateFolder.Visible = false;
            // 
            // richTextBox1
            // 
            this.richTextBox1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(204)))), ((int)(((byte)(255)))), ((int)(((byte)(153)))));
            this.richTextBox1.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.richTextBox1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.richTextBox1.Location = new System.Drawing.Point(41, 6);
            this.richTextBox1.Name = "richTextBox1";
            this.richTextBox1.ReadOnly = true;
            this.richTextBox1.Size = new System.Drawing.Size(504, 48);
            this.richTextBox1.TabIndex = 10;
            this.richTextBox1.Text = "When a Windows folder  is moved  but has not been updated in RALVAVAN database. " +
                "You can update the the folder location by  following the steps below: ";
            // 
            // groupBox5
            // 
            this.groupBox5.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(183)))), ((int)(((byte)(214)))), ((int)(((byte)(129)))));
            this.groupBox5.Controls.Add(this.label11);
            this.groupBox5.Controls.Add(this.richTextBox_oldpath);
            this.groupBox5.Location = new System.Drawing.Point(29, 135);
            this.groupBox5.Name = "groupBox5";
            this.groupBox5.Size = new System.Drawing.Size(686, 101);
            this.groupBox5.TabIndex = 9;
            this.groupBox5.TabStop = false;
            this.groupBox5.Text = "2-A.The old folder location";
            // 
            // label11
            // 
            this.label11.AutoSize = true;
            this.label11.Location = new System.Drawing.Point(30, 24);
            this.label11.Name = "label11";
            this.label11.Size = new System.Drawing.Size(584, 13);
            this.label11.TabIndex = 13;
            this.label11.Text = "Enter the OUTDATED folder (that has been moved)  location  (for example, or c:\\Pro" +
                "jects\\Project A, c:\\Home Work\\Math)";
            // 
            // richTextBox_oldpath
            // 
            this.richTextBox_oldpath.Location = new System.Drawing.Point(21, 43);
            this.richTextBox_oldpath.Name = "richTextBox_oldpath";
            this.richTextBox_oldpath.Size = new System.Drawing.Size(646, 40);
            this.richTextBox_oldpath.TabIndex = 9;
            this.richTextBox_oldpath.Text = "";
            // 
            // imageList2
            // 
            this.imageList2.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
            this.imageList2.ImageSize = new System.Drawing.Size(16, 16);
            this.imageList2.TransparentColor = System.Drawing.Color.Transparent;
            // 
            // contextMenu1
            // 
            this.contextMenu1.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
            this.menuItemOpen2,
            this.menuItemCopy2});
            this.contextMenu1.Popup += new System.EventHandler(this.contextMenu1_Popup);
            // 
            // menuItemOpen2
            // 
            this.menuItemOpen2.Index = 0;
            this.menuItemOpen2.Text = "Open";
            this.menuItemOpen2.Click += new System.EventHandler(this.menuItemOpen2_Click);
            // 
            // menuItemCopy2
            // 
            this.menuItemCopy2.Index = 1;
            this.menuItemCopy2.Text = "Copy";
            this.menuItemCopy2.Click += new System.EventHandler(this.menuItemCopy2_Click);
            // 
            // folderBrowserDialog1
            // 
            this.folderBrowserDialog1.HelpRequest += new System.EventHandler(this.folderBrowserDialog1_HelpRequest);
            // 
            // contextMenuStrip1
            // 
            this.contextMenuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.copyToolStripMenuItem});
            this.contextMenuStrip1.Name = "contextMenuStrip1";
            this.contextMenuStrip1.Size = new System.Drawing.Size(100, 26);
            // 
            // copyToolStripMenuItem
            // 
            this.copyToolStripMenuItem.Name = "copyToolStripMenuItem";
            this.copyToolStripMenuItem.Size = new System.Drawing.Size(99, 22);
            this.copyToolStripMenuItem.Text = "Copy";
            this.copyToolStripMenuItem.Click += new System.EventHandler(this.copyToolStripMenuItem_Click);
            // 
            // backgroundWorker1
            // 
            this.backgroundWorker1.WorkerReportsProgress = true;
            this.backgroundWorker1.WorkerSupportsCancellation = true;
            this.backgroundWorker1.DoWork += new System.ComponentModel.DoWorkEventHandler(this.backgroundWorker1_DoWork);
            this.backgroundWorker1.ProgressChanged += new System.ComponentModel.ProgressChangedEventHandler(this.worker1_ProgressChanged);
            this.backgroundWorker1.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.worker1_RunWorkerCompleted);
            // 
            // backgroundWorker2
            // 
            this.backgroundWorker2.WorkerReportsProgress = true;
            this.backgroundWorker2.WorkerSupportsCancellation = true;
            this.backgroundWorker2.DoWork += new System.ComponentModel.DoWorkEventHandler(this.backgroundWorker2_DoWork);
            this.backgroundWorker2.ProgressChanged += new System.ComponentModel.ProgressChangedEventHandler(this.worker2_ProgressChanged);
            this.backgroundWorker2.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.worker2_RunWorkerCompleted);
            // 
            // Form1
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(204)))), ((int)(((byte)(255)))), ((int)(((byte)(153)))));
            this.ClientSize = new System.Drawing.Size(1035, 415);
            this.Controls.Add(this.tabControl_FolderMove);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.Name = "Form1";
            this.ShowInTaskbar = false;
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.Text = "RALVAVAN-Windows File Synchronization";
            this.Load += new System.EventHandler(this.Form1_Load);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Form1_FormClosing);
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.groupBox_MagicSearch.ResumeLayout(false);
            this.groupBox2.ResumeLayout(false);
            this.tabControl_FolderMove.ResumeLayout(false);
            this.tabPage1.ResumeLayout(false);
            this.tabPage2.ResumeLayout(false);
            this.groupBox4.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_redArrow)).EndInit();
            this.groupBox3.ResumeLayout(false);
            this.panel_redArrow_text.ResumeLayout(false);
            this.panel_fileExtensionAdd.ResumeLayout(false);
            this.panel_fileExtensionAdd.PerformLayout();
            this.tabPage_FolderUpdate.ResumeLayout(false);
            this.groupBox8.ResumeLayout(false);
            this.groupBox7.ResumeLayout(false);
            this.groupBox7.PerformLayout();
            this.groupBox6.ResumeLayout(false);
            this.groupBox5.ResumeLayout(false);
            this.groupBox5.PerformLayout();
            this.contextMenuStrip1.ResumeLayout(false);
            this.ResumeLayout(false);

		}
        #endregion

		#region code_RALVAVAN
		/// <summary>
		/// Settings file under the user's Documents folder (SpecialFolder.Personal). Form1_Load
		/// reads it first, and saveSettingToFile rewrites it after most combo changes.
		/// </summary>
		public static string configFileName = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            + "\\Ralvavan Saved Files\\Personal Settings\\RALVAVAN Watcher.config";
        public static string LogFileName = "RALVAVAN File Watch.log";



        /// <summary>
        /// With exactly one folder selected, a double-click opens it with explorer.exe when it
        /// exists or is an http address. A single left click with one selection re-filters the file
        /// list to that folder, either from local history or from the last search results,
        /// depending on the Search Database box.
        /// </summary>
        private void listView2_MouseClick(object sender, MouseEventArgs e)
        {
            if (e.Clicks >= 2)
            {
                if (listView2.SelectedItems.Count != 1)
                {
                    return;
                }

                foreach (ListViewItem fi in listView2.SelectedItems)
                {
                    string des = fi.Tag.ToString();

                    if (System.IO.File.Exists(des) || System.IO.Directory.Exists(des) || des.ToLower().StartsWith("http:"))
                    {
                        System.Diagnostics.Process.Start("explorer.exe", des);
                    }
                }
            }
            if (e.Button == MouseButtons.Left && e.Clicks == 1 && listView2.SelectedItems.Count == 1)
            {
                if (!checkBoxSearch.Checked)
                {
                    showFileHistory();
                }
                else
                {
                    showFiles(magicSearch);
                }

            }
        }



        /// <summary>
        /// Decides whether closing really closes. Holding Ctrl or a remote quit saves the history
        /// and closes. Any other user close is cancelled and the window hidden, so the process
        /// keeps running. Other reasons, such as system shutdown or Application.Exit, save the
        /// history and close.
        /// </summary>
        private void Form1_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
        {
            // ModifierKeys is read at closing time, so Ctrl must be held down while the window is
            // being closed.
            if (ModifierKeys == Keys.Control || remotingQuit)
            {
                 
                ObmeTor.saveHistoryToFile();
            }
            else
            {

                if (e.CloseReason == CloseReason.UserClosing)
                {
                    e.Cancel = true;
                    this.Visible = false;
                }
                else
                {
                    ObmeTor.saveHistoryToFile();
                }
            }
        }

        private void ListViewInit()
        {
          
        }
		
		private void listViewConfig()
		{
		}

        /// <summary>
        /// Static, so history is read from disk once per process, even though the default-settings
        /// button runs Form1_Load again.
        /// </summary>
        private static bool isFirstFormLoad = true;
		private static int mouseFrom = 0;



        /// <summary>
        /// Clears the history of the first file watcher only and empties both lists; callers
        /// refresh afterwards.
        /// </summary>
        public void clearFileHistory()
        {
            userSetting.fileWatcher[0].clearHistory();
            listView1.Items.Clear();
            listView2.Items.Clear();
        }

        /// <summary>
        /// Rebuilds both lists from the first file watcher's history. Entries without an extension
        /// go to the folder list (listView2) and the rest to the file list (listView1). The search
        /// words filter both lists, but the selected folder filters only the file list. The
        /// selection is read before the lists are cleared, because clearing drops it.
        /// </summary>
        public void showFileHistory()
        {
            if (userSetting.fileWatcher == null)
            {
                return;
            }
            
            string selectedPath = null;
            int selectedPathHashCode = 0;


            // The search text is split on single spaces, and every word must occur in the
            // lowercased path. Example: "tax draft" keeps c:\docs\tax_draft.pdf but drops
            // c:\docs\tax_final.pdf. Doubled spaces give empty words, which match any path.
            string searchText = this.SearchBox.Text.ToLower();
            string[] searchWords = searchText.Split(' ');
            // The selected folder is identified by the hash of its lowercased path. A file is
            // listed against the selection only when its folderHash equals this value.
            if (listView2.SelectedItems.Count > 0)
            {
                selectedPath = listView2.SelectedItems[0].Tag.ToString();
                selectedPathHashCode = selectedPath.ToLower().GetHashCode();
            }

            listView1.SmallImageList = imageList1;
            listView1.View = View.Details;
            listView2.SmallImageList = imageList1;
            listView2.View = View.Details;

            // An existing watcher with an empty list clears both views. With no watcher at all,
            // the views are left as they are.
            if (userSetting.fileWatcher.Length > 0)
            {
                if (userSetting.fileWatcher[0].fileList.Count == 0)
                {

                    listView1.Items.Clear();
                    listView2.Items.Clear();

                    return;
                }
            }
            else if (userSetting.fileWatcher.Length < 1)
            {
                return;
            }

            ArrayList history = new ArrayList();
            listView1.Items.Clear();
            listView2.Items.Clear();

            history.AddRange(userSetting.fileWatcher[0].getHistoryList());

            try
            {
                if (history != null)
                {
                    foreach (EnrollFiles item in history)
                    {

                        // This filter runs before the folder-or-file decision, so it removes
                        // folders and files alike.
                        if (item != null && this.SearchBox.Text != "" && SearchBox.Text != null)
                        {

                            bool skip = false;

                            foreach (string key in searchWords)
                            {
                                if ((item.path.ToLower().IndexOf(key)) < 0)
                                {
                                    skip = true;
                                    break;

                                }

                            }
                            if (skip)
                            {
                                continue;
                            }

                        }

                        if (item != null) //sometimes this could be null (coding style); this is why this good check is here.
                        {
                            int index = fetchSmallIcon(item.path);
                            ListViewItem lvi = new ListViewItem("", index);

                            //takes care of displaying a folder, 
                            lvi.Tag = item.path;

                            // Paths that no longer exist on disk stay listed but are shown in
                            // grey.
                            if (!System.IO.File.Exists(item.path) && !System.IO.Directory.Exists(item.path))
                            {
                                lvi.Selected = false;
                                lvi.ForeColor = System.Drawing.Color.Gray;
                            }

                            // No extension is taken to mean a folder. So a file without an
                            // extension is listed as a folder, and a folder whose name contains a
                            // dot is listed as a file.
                            if (System.IO.Path.GetExtension(item.path) == "")
                            {

                                DateTime dTime = item.time;
                                TimeSpan timeElapsed = DateTime.Now - dTime;
                                // Whole days, truncated: 47 hours ago gives "1 D". Duration()
                                // keeps the age positive even if the item's time lies in the
                                // future.
                                int days = (int)timeElapsed.Duration().TotalDays;
                                string timeConverted = days.ToString() + " D";
                                // Column 1 is the 1-pixel column set up in Form1_Load. It holds
                                // the age in minutes and is the column both lists are sorted on
                                // after filling.
                                lvi.SubItems.Add(timeElapsed.Duration().TotalMinutes.ToString());
                                lvi.SubItems.Add(shortPath(item.path));
                                lvi.SubItems.Add(timeConverted);

                                if (selectedPathHashCode == lvi.Tag.ToString().ToLower().GetHashCode())
                                {
                                    lvi.BackColor = Color.Wheat;
                                }
                                listView2.Items.Add(lvi);
                            }
                            else
                            {

                                DateTime dTime = item.time;
                                TimeSpan timeElapsed = DateTime.Now - dTime;
                                int days = (int)timeElapsed.Duration().TotalDays;

                                string timeConverted = days.ToString() + " D";

                                lvi.SubItems.Add(timeElapsed.Duration().TotalMinutes.ToString());


                                // With no folder selected (hash 0), every file is listed;
                                // otherwise only files whose folderHash matches. Files that fail
                                // the test are not added to listView1.
                                if (selectedPathHashCode == 0 || item.folderHash == selectedPathHashCode)
                                {
                                    lvi.SubItems.Add(System.IO.Path.GetFileName(item.path));
                                    // The Time column reads like "2 D-3:45 PM": whole days, then
                                    // the time of day from ToShortTimeString in the current
                                    // culture.
                                    lvi.SubItems.Add(timeConverted + "-" + item.time.ToShortTimeString());
                                    lvi.SubItems.Add(shortPath(System.IO.Path.GetDirectoryName(item.path) + "\\"));
                                    EventTypeS eType = new EventTypeS(item.eventType);
                                    if (selectedPathHashCode == lvi.Tag.ToString().ToLower().GetHashCode())
                                    {
                                        lvi.BackColor = Color.Wheat;
                                    }
                                    if (eType != null)
                                    {

                                        lvi.SubItems.Add(eType.ToString());

                                        listView1.Items.Add(lvi);

                                    }

                                }

                            }
                        }
                    }
                }

                // Both sorters are reset to column 1 ascending after filling, so any order chosen
                // by clicking a header is replaced on each refresh.
                lvwColumnSorter.SortColumn = 1;
                lvwColumnSorter.Order = System.Windows.Forms.SortOrder.Ascending;
                lvwColumnSorter2.SortColumn = 1;
                lvwColumnSorter2.Order = System.Windows.Forms.SortOrder.Ascending;
                listView1.Sort();
                listView2.Sort();
            }

            catch (Exception exc)
            {
                string tmp = exc.Message;
            }

        }

        /// <summary>
        /// Fills the lists from database search results instead of local history. Each element is
        /// converted to a MagicFileType. Web entries go to the file list in brown with their
        /// description and address, folders (no extension) go to the folder list, and files go to
        /// the file list, limited to the selected folder when one is chosen. An empty result clears
        /// both lists.
        /// </summary>
        public void showFiles(ArrayList arr)
        {
            string selectedPath = null;
            string searchText = null;
            if (this.SearchBox.Text != null)
            {
                searchText = this.SearchBox.Text.ToLower();
            }


            // SearchBox.Text is never null on a TextBox, so searchText is always set here.
            string[] searchWords = searchText.Split(' ');

            if (arr.Count == 0)
            {

                if (listView1 != null)
                {
                    listView1.Items.Clear();
                }
                if (listView2 != null)
                {
                    listView2.Items.Clear();
                }

                return;
            }


            if (listView1 != null)
            {
                listView1.Items.Clear();
            }

            // The selection is captured after listView1 is cleared but before listView2 is, since
            // clearing listView2 would lose it.
            string selectedPath_lower = null;
            if (listView2.SelectedItems.Count > 0)
            {
                selectedPath = listView2.SelectedItems[0].Tag.ToString();
                selectedPath_lower = selectedPath.ToLower();
            }

            listView1.SmallImageList = imageList1;
            listView1.View = View.Details;
            listView2.SmallImageList = imageList1;
            listView2.View = View.Details;


            try
            {

                listView1.Items.Clear();
                listView2.Items.Clear();

                if (arr == null) return;

                foreach (Object f in arr)
                {
                    MagicFolder_2in1.MagicFileType fi = MagicFolder_2in1.MagicFolder_2in1.convertMagicFileType(f);
                    if (fi.Path == "")
                    {
                        continue;
                    }

                    int index = fetchSmallIcon(fi.Path);
                    ListViewItem lvi = new ListViewItem("", index);

                    //takes care of displaying a folder    
                    lvi.Tag = fi.Path;
                    // Missing paths are greyed out, except web entries, which have no local file
                    // to check.
                    if (!System.IO.File.Exists(fi.Path) && !System.IO.Directory.Exists(fi.Path) && fi.Type != "web")
                    {
                        lvi.Selected = false;
                        lvi.ForeColor = System.Drawing.Color.Gray;
                    }
                    if (fi.Type == "web")
                    {
                        lvi.ForeColor = System.Drawing.Color.Brown;
                    }

                    try
                    {
                        // Time is converted with Convert.ToDateTime. If that or any later step for
                        // this entry throws, the catch below drops only this entry and the loop
                        // goes on.
                        DateTime dTime = Convert.ToDateTime(fi.Time);
                        TimeSpan timeElapsed = DateTime.Now - dTime;
                        int days = (int)timeElapsed.Duration().TotalDays;
                        string timeConverted = days.ToString() + " D";

                        // A non-web path without an extension is treated as a folder.
                        if ((System.IO.Path.GetExtension(fi.Path) == "") && (fi.Type != "web"))
                        {
                            lvi.SubItems.Add(timeElapsed.Duration().TotalMinutes.ToString());
                            lvi.SubItems.Add(shortPath(fi.Path));
                            lvi.SubItems.Add(timeConverted);
                            if (selectedPath_lower != null)
                            {
                                if (selectedPath_lower == lvi.Tag.ToString().ToLower())
                                {
                                    lvi.BackColor = Color.Wheat;
                                }
                            }
                            listView2.Items.Add(lvi);

                        }
                        else if (fi.Type == "web")
                        {
                            lvi.SubItems.Add(timeElapsed.Duration().TotalMinutes.ToString());
                            lvi.SubItems.Add(fi.Description);
                            lvi.SubItems.Add(timeConverted + "-" + dTime.ToShortTimeString());
                            lvi.SubItems.Add(fi.Path);
                            lvi.SubItems.Add("N/A");
                            listView1.Items.Add(lvi);

                        }
                        else
                        {
                            lvi.SubItems.Add(timeElapsed.Duration().TotalMinutes.ToString());
                            // With a folder selected, a file is kept only if its lowercased parent
                            // directory equals the lowercased selected path. Example: selecting
                            // c:\work keeps c:\work\a.txt but not c:\work\sub\b.txt, whose parent
                            // is c:\work\sub.
                            if (selectedPath != null && (System.IO.Path.GetDirectoryName(fi.Path.ToLower()) != selectedPath_lower))
                            {
                                continue;
                            }
                            lvi.SubItems.Add(System.IO.Path.GetFileName(fi.Path));
                            lvi.SubItems.Add(timeConverted + "-" + dTime.ToShortTimeString());
                            lvi.SubItems.Add(shortPath(System.IO.Path.GetDirectoryName(fi.Path) + "\\"));
                            if (selectedPath != null)
                            {
                                if (selectedPath_lower == lvi.Tag.ToString().ToLower())
                                {
                                    lvi.BackColor = Color.Wheat;
                                }
                            }
                            lvi.SubItems.Add("N/A");

                            listView1.Items.Add(lvi);
                        }


                        // Sorting runs after each added entry, so both lists stay ordered by
                        // column 1 ascending as they grow.
                        lvwColumnSorter.SortColumn = 1;
                        lvwColumnSorter.Order = System.Windows.Forms.SortOrder.Ascending;
                        lvwColumnSorter2.SortColumn = 1;
                        lvwColumnSorter2.Order = System.Windows.Forms.SortOrder.Ascending;
                        listView1.Sort();
                        listView2.Sort();
                    }
                    catch
                    {
                    }


                }
            }
            catch (Exception exc)
            {
                string tmp = exc.Message;
            }
        }

        /// <summary>
        /// Shortens a path for display to its first three characters (the drive, e.g. "C:\"), then
        /// " ~ ", then its last 30 characters. Paths of 37 characters or fewer come back unchanged,
        /// because the short form would not be shorter.
        /// </summary>
        private string shortPath(string path1)
        {
            int pickLength = 30; //how many chars out of path1 we will pick. 
            string disk = path1.Substring(0, 3);
            // The tail starts 30 characters from the end, but never before index 4. Example: a
            // 50-character path gives fromIndex 20, so the tail is characters 20 to 49.
            int fromIndex = path1.Length - pickLength > 4 ? path1.Length - pickLength : 4;
            // Caps the tail at the end of the string. Example: a 20-character path gives fromIndex
            // 4 and pickLength 16.
            pickLength = fromIndex + pickLength < path1.Length ? pickLength : path1.Length - fromIndex;
            string str = path1.Substring(fromIndex, pickLength);
            // The full path is returned when drive plus tail would be longer than the path minus
            // 5. For 50 characters, 3 + 30 = 33 is not above 45, so the shortened form is
            // returned. For 37 characters, 33 is above 32, so the whole path comes back.
            if ((disk.Length + str.Length) > (path1.Length - 5))
            {
                return path1;
            }
            else
            {
                return disk + " ~ " + str;
            }
        }

		// refreash history
		private void refresh_Click(object sender, System.EventArgs e)
		{
            // Clearing the search text and leaving search mode makes showFileHistory list the
            // whole local history.
            SearchBox.Text = "";
            checkBoxSearch.Checked = false;
			showFileHistory();
		}



		/// <summary>
		/// Fired once by Clock, 5 seconds after it is enabled, and refreshes the history lists.
		/// </summary>
		private void Clock_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
		{
            showFileHistory();
		}

		private void clearButton_Click(object sender, System.EventArgs e)
		{
            clearFileHistory();
            showFileHistory();
		}


        /// <summary>
        /// Also re-run by the default-settings button, so the column and combo fills below
        /// happen again on each call; both are cleared first.
        /// </summary>
        public void Form1_Load(object sender, System.EventArgs e)
        {
            // Settings are loaded only when the file exists. Otherwise userSetting keeps its
            // current values, and updateAccountSelectionComboBox writes a new file further down.
            if (File.Exists(configFileName))
            {
                userSetting.loadSettingFromFile(configFileName);
            }
            listView1.View = System.Windows.Forms.View.Details;
            listView1.AllowColumnReorder = true;
            listView1.FullRowSelect = true;
            listView1.Sorting = System.Windows.Forms.SortOrder.Descending;
            // listView1 columns are: icon (21 px), age in minutes (1 px), Name, Time, Folder and
            // Event. The subitem order written by showFileHistory and showFiles must match this
            // layout.
            listView1.Columns.Clear();
            listView1.Columns.Add("", 21, System.Windows.Forms.HorizontalAlignment.Right);
            listView1.Columns.Add("", 1, System.Windows.Forms.HorizontalAlignment.Left);
            listView1.Columns.Add("Name", 180, System.Windows.Forms.HorizontalAlignment.Left);
            listView1.Columns.Add("Time", 90, System.Windows.Forms.HorizontalAlignment.Left);
            listView1.Columns.Add("Folder", 200, System.Windows.Forms.HorizontalAlignment.Left);
            listView1.Columns.Add("Event", 60, System.Windows.Forms.HorizontalAlignment.Left);

            listView2.AllowColumnReorder = false;
            listView2.FullRowSelect = true;
            listView2.View = View.Details;
            listView2.Sorting = SortOrder.Ascending;
            listView2.FullRowSelect = true;
            listView2.Columns.Clear();
            // listView2 columns are: icon, age in minutes (1 px), Folder and Time in whole days.
            listView2.Columns.Add("", 21, HorizontalAlignment.Left);
            listView2.Columns.Add("", 1, HorizontalAlignment.Left);
            listView2.Columns.Add("Folder", 200, HorizontalAlignment.Left);
            listView2.Columns.Add("Time", 55, HorizontalAlignment.Left);
            combox_sqlEngineType.Items.Clear();
            comboBox_SQLType_UpdateFolder.Items.Clear();
            comboBox_SqlSelection.Items.Clear();
            // With one installed engine, it is preselected in all three engine combos. The sync
            // and update-folder engine combos are then hidden and the account combos shown.
            // Setting SelectedIndex fires the handlers attached in the constructor, which load the
            // account lists.
            if (Names.InstalledList.Count == 1)
            {
                string ename = Names.sqlTypesToString(Names.InstalledList[0]);
                combox_sqlEngineType.Items.Add(ename);
                combox_sqlEngineType.SelectedIndex = 0;
                combox_sqlEngineType.Visible = false;
                comboBox_MagicFolder_Syn.Visible = true; //the User needs to select from the list.
                comboBox_SqlSelection.Items.Add(ename);
                comboBox_SqlSelection.SelectedIndex = 0;
                combox_sqlEngineType.Visible = false;
                databaseSelection.Visible = true;
                comboBox_SQLType_UpdateFolder.Items.Add(ename);
                comboBox_SQLType_UpdateFolder.SelectedIndex = 0;
                comboBox_SQLType_UpdateFolder.Visible = false;
                comboBox_Account_UpdateFolder.Visible = true; //the User needs to select from the list.

               


            }
            else if (Names.InstalledList.Count > 1)
            {
                string ename;
                // With several engines, each name is added once to each of the three engine
                // combos, and the user chooses.
                foreach (Ralvavan.SQL.sqlTypes sName in Names.InstalledList)
                {
                    ename = Names.sqlTypesToString(sName);
                    if (!combox_sqlEngineType.Items.Contains(ename))
                    {
                        combox_sqlEngineType.Items.Add(ename);
                    }
                    if (!comboBox_SqlSelection.Items.Contains(ename))
                    {
                        comboBox_SqlSelection.Items.Add(ename);
                    }
                    if (!comboBox_SQLType_UpdateFolder.Items.Contains(ename))
                    {
                        comboBox_SQLType_UpdateFolder.Items.Add(ename);
                    }
                }
            }
            else
            {
                // With no engine installed, the app shows a message and calls Application.Exit.
                // That closes the form with a non-user reason, so Form1_FormClosing saves the
                // history.
                combox_sqlEngineType.Visible = true; //the User needs to select from the list.
                comboBox_MagicFolder_Syn.Visible = true; //the User needs to select from the list.
                databaseSelection.Visible = true;
                comboBox_SqlSelection.Visible = true;

                System.Windows.Forms.MessageBox.Show("Application needs to exit because RALVAVAN Server is not installed locally on this computer");
                System.Windows.Forms.Application.Exit();

            }
            // Restores the saved upload engine. The Contains gate needs an exact, case-sensitive
            // match, and the loop then selects the item by case-insensitive comparison. The
            // selection fires the engine handler, which reloads the upload accounts.
            if ((userSetting.SQLType != null) && (userSetting.SQLType != "") && (combox_sqlEngineType.Items.Contains(userSetting.SQLType)))
            {
                foreach (Object engine in combox_sqlEngineType.Items)
                {
                    if (engine.ToString().ToLower()
                        == userSetting.SQLType.ToLower())
                    {
                        combox_sqlEngineType.SelectedItem = engine;

                    }
                }
            }
            // The same restore for the search engine, which reloads the search account list
            // through its handler.
            if ((userSetting.SQLType_search != null) && (userSetting.SQLType_search != "") && (comboBox_SqlSelection.Items.Contains(userSetting.SQLType_search)))
            {
                foreach (Object engine in comboBox_SqlSelection.Items)
                {
                    if (engine.ToString().ToLower()
                        == userSetting.SQLType_search.ToLower())
                    {
                        comboBox_SqlSelection.SelectedItem = engine;

                    }
                }
            }
            // The account lists are reloaded and the saved accounts re-selected only after the
            // engines are chosen, because each account list depends on its selected engine.
            updateSQLAccountsFileSync();
            updateSQLAccounts();
            updateAccountSelectionComboBox();

           

            // History is read from ObmeTor.HistoryFileName on the first load only, and only when a
            // file watcher exists and the file is present.
            if (isFirstFormLoad)
            {
                if (userSetting.fileWatcher != null && userSetting.fileWatcher.Length > 0)
                {
                    if (File.Exists(ObmeTor.HistoryFileName))
                    {
                        ObmeTor.loadHistoryFromFile();
                    }
                }
                isFirstFormLoad = false;
            }
            showFileHistory();

            // Rebuilds the watch-folder list from the settings table. Folders missing on disk are
            // removed from the settings and skipped; the rest are sorted by path and keep their
            // check state.
            Hashtable table = userSetting.GetWatchDirectories;

            IDictionaryEnumerator ienm = table.GetEnumerator();


            checkedListBox_WatchFolders.Items.Clear();
            checkedListBox_WatchFileTypes.Items.Clear();

            // The arrays are sized before pruning, so pruned slots stay null. Array.Sort moves the
            // nulls to the front, and the check below skips them.
            string[] fld = new string[userSetting.GetWatchDirectories.Count];
            bool[] chk = new bool[userSetting.GetWatchDirectories.Count];

            int j = 0;
            while (ienm.MoveNext())
            {
                
                //prune those not existing folders, unlike "watchFolders" these folders can be from different devices. 
                //there's no point to put a modify button there to delete any of them. 
                if (!Directory.Exists((string)ienm.Key))
                {
                    userSetting.removeWatchDirectory((string)ienm.Key);
                    continue;
                }
                if (j < fld.Length)
                {
                    fld[j] = (string)ienm.Key;
                    if (ienm.Value is bool) {
                        chk[j] = (bool)ienm.Value;
                    } else {
                        // To prevent bools getting turned into strings (Legacy issue)
                        chk[j] = true;
                    }
                    j++;
                }
            }

            //sorting
            Array.Sort(fld, chk);

            for (int k = 0; k < fld.Length; k++)
            {
                if (fld[k] != null && fld[k] != "")
                {
                    checkedListBox_WatchFolders.Items.Add(fld[k], chk[k]);
                }
            }

            // Each account combo is shown only when its engine combo has a selection, since the
            // account list stays empty until then.
            if (combox_sqlEngineType.SelectedIndex < 0)
            {
                comboBox_MagicFolder_Syn.Visible = false; 
            }
            else
            {
                comboBox_MagicFolder_Syn.Visible = true;
            }
            if (comboBox_SqlSelection.SelectedIndex < 0)
            {
                databaseSelection.Visible = false;
            }
            else
            {
                databaseSelection.Visible = true;
            }
            if (comboBox_SQLType_UpdateFolder.SelectedIndex < 0)
            {
                comboBox_Account_UpdateFolder.Visible = false;
            }
            else
            {
                comboBox_Account_UpdateFolder.Visible = true;
            }

        }


        /// <summary>
        /// This function updates all accounts selection combo boxes and select the selected one to whatever
        /// the default account shown as.
        /// </summary>
        public void updateAccountSelectionComboBox()
        {
            #region For Searching

            // Selects the saved search account in databaseSelection when it is one of the loaded
            // items. The loop compares ignoring case, but Contains above requires the exact case.
            if ((userSetting.SQLType_search != "") && (userSetting.SQLType_search != null)
                && (userSetting.SQLAccount_search != "") && (userSetting.SQLAccount_search != null)
                    && (databaseSelection.Items.Contains(userSetting.SQLAccount_search)))
            {
                for (int i = 0; i < databaseSelection.Items.Count; i++)
                {
                    string str = databaseSelection.Items[i].ToString();
                    if (str.ToLower() == userSetting.SQLAccount_search.ToLower())
                    {
                        databaseSelection.SelectedIndex = i;
                    }
                }
            }

            #endregion

            #region For uploading MagicFolders
            // The same for the upload account. Selecting a different index fires
            // comboBox_MagicFolder_Syn_SelectedIndexChanged, which saves and activates the
            // setting, and activateUserSetting is then called again here.
            if ((userSetting.SQLType != "") && (userSetting.SQLType != null)
                && (userSetting.SQLAccount != "") && (userSetting.SQLAccount != null)
                    && (comboBox_MagicFolder_Syn.Items.Contains(userSetting.SQLAccount)))
            {
                for (int j = 0; j < comboBox_MagicFolder_Syn.Items.Count; j++)
                {
                    string str1 = comboBox_MagicFolder_Syn.Items[j].ToString();
                    if (str1.ToLower() == userSetting.SQLAccount.ToLower())
                    {
                        comboBox_MagicFolder_Syn.SelectedIndex = j;
                        userSetting.activateUserSetting();
                    }
                }
            }

            #endregion

            // Creates the settings file on first run, so the next Form1_Load finds it.
            if (!System.IO.File.Exists(configFileName))
            {
                userSetting.saveSettingToFile(configFileName);
            }
        }



        /// <summary>
        /// Refills the upload account combo for the selected sync engine from getAccountList,
        /// without adding a name twice. A null list shows an error and leaves the combo empty.
        /// Nothing happens while no engine is selected.
        /// </summary>
        private void updateSQLAccountsFileSync()
        {
            if (combox_sqlEngineType.SelectedIndex > -1)
            {
                comboBox_MagicFolder_Syn.Items.Clear();
                string sqlType = combox_sqlEngineType.SelectedItem.ToString();
                if (sqlType != null && sqlType != "")
                {
                    ArrayList accounts = MagicFolder_2in1.MagicFolder_2in1.getAccountList(sqlType);
                    if (accounts == null)
                    {
                        System.Windows.Forms.MessageBox.Show("Error: RALVAVAN File Sync failed to obtained any account information from the local machien. It has to exit.");
                    }
                    if (accounts != null)
                    {
                        foreach (string user in accounts)
                        {
                            if (comboBox_MagicFolder_Syn.Items.Count <= 0)
                            {
                                comboBox_MagicFolder_Syn.Items.Add(user);
                            }
                            else if (!comboBox_MagicFolder_Syn.Items.Contains(user))
                            {
                                comboBox_MagicFolder_Syn.Items.Add(user);
                            }
                        }

                    }

                }
            }
        }

        /// <summary>
        /// Refills two account combos: the search accounts for comboBox_SqlSelection and the
        /// update-folder accounts for comboBox_SQLType_UpdateFolder, each only when its engine has
        /// a selection. Both are rebuilt whichever engine changed, and their text is reset to a
        /// prompt.
        /// </summary>
        private void updateSQLAccounts()
        {
            if (comboBox_SqlSelection.SelectedIndex > -1)
            {
                databaseSelection.Text = "[select an account]";
                databaseSelection.Items.Clear();
                string sqlType = comboBox_SqlSelection.SelectedItem.ToString();
                if (sqlType != null && sqlType != "")
                {
                    ArrayList accounts = MagicFolder_2in1.MagicFolder_2in1.getAccountList(sqlType);
                    if (accounts == null)
                    {
                        System.Windows.Forms.MessageBox.Show("Error: RALVAVAN File Sync failed to obtained any account information from the local machien. It has to exit.");
                    }
                    if (accounts != null)
                    {
                        foreach (string user in accounts)
                        {
                            if (databaseSelection.Items.Count <= 0)
                            {
                                databaseSelection.Items.Add(user);
                            }
                            else if (!databaseSelection.Items.Contains(user))
                            {
                                databaseSelection.Items.Add(user);
                            }
                        }

                    }

                }
            }
            if (comboBox_SQLType_UpdateFolder.SelectedIndex > -1) //This is for updating the file path.
            {
                comboBox_Account_UpdateFolder.Text = "[select an account]";
                comboBox_Account_UpdateFolder.Items.Clear();
                string sqlType = comboBox_SQLType_UpdateFolder.SelectedItem.ToString();
                if (sqlType != null && sqlType != "")
                {
                    ArrayList accounts = MagicFolder_2in1.MagicFolder_2in1.getAccountList(sqlType);
                    if (accounts == null)
                    {
                        System.Windows.Forms.MessageBox.Show("Error: RALVAVAN File Sync failed to obtained any account information from the local machien. It has to exit.");
                    }
                    if (accounts != null)
                    {
                        foreach (string user in accounts)
                        {
                            if (comboBox_Account_UpdateFolder.Items.Count <= 0)
                            {
                                comboBox_Account_UpdateFolder.Items.Add(user);
                            }
                            else if (!comboBox_Account_UpdateFolder.Items.Contains(user))
                            {
                                comboBox_Account_UpdateFolder.Items.Add(user);
                            }
                        }

                    }

                }
            }
        }

        /// <summary>
        /// Clicking the current sort column flips its direction; clicking another column makes it
        /// the sort column in ascending order. Example: two clicks on Name give ascending, then
        /// descending.
        /// </summary>
        private void listView1_ColumnClick(object sender, System.Windows.Forms.ColumnClickEventArgs e)
        {
                    // Determine if clicked column is already the column that is being sorted.
                    if ( e.Column == lvwColumnSorter.SortColumn )
                    {
                            // Reverse the current sort direction for this column.
                            if (lvwColumnSorter.Order == System.Windows.Forms.SortOrder.Ascending)
                            {
                                    lvwColumnSorter.Order = System.Windows.Forms.SortOrder.Descending;
                            }
                            else
                            {
                                    lvwColumnSorter.Order = System.Windows.Forms.SortOrder.Ascending;
                        }
                    }
                    else
                    {
                            // Set the column number that is to be sorted; default to ascending.
                            lvwColumnSorter.SortColumn = e.Column;
                            lvwColumnSorter.Order = System.Windows.Forms.SortOrder.Ascending;
                    }

                    // Perform the sort with these new sort options.
                    listView1.Sort();
            }

        /// <summary>
        /// Opens each selected file or folder that exists with explorer.exe. Web addresses are not
        /// opened from here, unlike the Open menu item.
        /// </summary>
        private void listView1_DoubleClick(object sender, System.EventArgs e)
        {
			if ( listView1.SelectedItems.Count <= 0 )
			{
				return;
			}
			foreach ( ListViewItem fi in listView1.SelectedItems )
			{
				string des = fi.Tag.ToString();

				if ( System.IO.File.Exists(des) || System.IO.Directory.Exists(des))
				{
					System.Diagnostics.Process.Start("explorer.exe", des);
				}
			}
		}

		/// <summary>
		/// Right-click shows the file menu (Open, Copy, Find Target) at the pointer.
		/// </summary>
		private void listView1_MouseUp(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			if ( e.Button == MouseButtons.Right )
			{
				contextMenu2.Show(listView1, new System.Drawing.Point(e.X, e.Y));
			}
		}

		/// <summary>
		/// Puts the selected paths on the clipboard as a file-drop list, the format Explorer pastes
		/// as files. The second argument keeps the data on the clipboard after this process exits.
		/// </summary>
		private void copyMenuItem_Click(object sender, System.EventArgs e)
		{
			int count = listView1.SelectedItems.Count;
			string[] filesToCopy = new string[count];
			int i = 0;

			if ( count <= 0 )
			{
				return;
			}

			foreach ( ListViewItem item in listView1.SelectedItems )
			{

				if ( i < count )
				{
					filesToCopy[i] = item.Tag.ToString();
				}
				i++;

			}
			DataObject iData = new DataObject(DataFormats.FileDrop, filesToCopy);
			Clipboard.SetDataObject(iData, true); 
		}

		private void listView1_DragDrop(object sender, System.Windows.Forms.DragEventArgs e)
		{
			
		}

		/// <summary>
		/// Starts a drag of the selected entries, and paths that no longer exist leave a null slot
		/// in the array. Ctrl alone offers Move, Shift alone offers Link, and anything else offers
		/// Copy. Because the tests use ==, Ctrl+Shift falls through to Copy.
		/// </summary>
		private void listView1_ItemDrag(object sender, System.Windows.Forms.ItemDragEventArgs e)
		{
			int count = listView1.SelectedItems.Count;

			if ( count <= 0 )
			{
				return;
			}

			string[] files = new string[count];
			  
			int i = 0;
			
			foreach ( ListViewItem item in listView1.SelectedItems )
			{
				if ( i < count  )
				{
					if ( System.IO.File.Exists( item.Tag.ToString() ) || System.IO.Directory.Exists(item.Tag.ToString()))
					{
						files[i] = item.Tag.ToString();
					}
				}
				i++;
			}


			if ( files != null )
			{
				if ( ModifierKeys == Keys.Control)
				{
					DoDragDrop(new DataObject(DataFormats.FileDrop, files), DragDropEffects.Move);

				}

				else if ( ModifierKeys == Keys.Shift)
				{
					DoDragDrop(new DataObject(DataFormats.FileDrop, files), DragDropEffects.Link);
				}

				else
				{
					DoDragDrop(new DataObject(DataFormats.FileDrop, files), DragDropEffects.Copy);
				}

				listView1.Refresh();
			}
		}

		private void listView1_ItemCheck(object sender, System.Windows.Forms.ItemCheckEventArgs e)
		{
			// CurrentValue is the state before the change. Unchecked means it is about to
			// become checked, so the row is selected.
			if ( e.CurrentValue == CheckState.Unchecked )
			{
				listView1.Items[e.Index].Selected = true;
			}
			else
			{
				listView1.Items[e.Index].Selected = false;
			}
		}



		private void contextMenu2_Popup(object sender, System.EventArgs e)
		{
			
		}

		/// <summary>
		/// Deletes the selected files or folders from disk without asking. Directory.Delete without
		/// the recursive flag removes empty folders only; a non-empty one throws an IOException.
		/// </summary>
		private void menuItemDelete_Click(object sender, System.EventArgs e)
		{

			if ( listView1.SelectedItems.Count <= 0 )
			{
				return;
			}

			foreach ( ListViewItem item in listView1.SelectedItems )
			{
				if ( System.IO.File.Exists( item.Tag.ToString() ) )
				{
					System.IO.File.Delete(item.Tag.ToString());
				}
				else if ( System.IO.Directory.Exists( item.Tag.ToString() ))
				{
					System.IO.Directory.Delete(item.Tag.ToString());
				}
			}
		}

		/// <summary>
		/// Opens every selected entry that exists or is an http address through explorer.exe.
		/// </summary>
		private void menuItemOpen_Click(object sender, System.EventArgs e)
		{
			if ( listView1.SelectedItems.Count <= 0 )
			{
				return;
			}
			foreach ( ListViewItem fi in listView1.SelectedItems )
			{
				string des = fi.Tag.ToString();

				if ( System.IO.File.Exists(des) || System.IO.Directory.Exists(des) || des.ToLower().StartsWith("http:")  )
				{
					System.Diagnostics.Process.Start("explorer.exe", des);
				}
			}
		}



		private void listView1_MouseEnter(object sender, System.EventArgs e)
		{

			mouseTo = 2;
		}

		private void listView1_MouseLeave(object sender, System.EventArgs e)
		{
			mouseFrom =2;
			mouseTo = 0;
		}

		private void listView2_MouseEnter(object sender, System.EventArgs e)
		{
			mouseTo = 3;
		}

		private void listView2_MouseLeave(object sender, System.EventArgs e)
		{
			mouseFrom = 3;
			mouseTo = 0;
		}

		private void form1Opacity()
		{
		
		}


		private void clk_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
		{
			form1Opacity();
		}

		private void listView1_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			
		}

		/// <summary>
		/// Opens Explorer with the first selected file highlighted by the /select switch; folders
		/// and missing files do nothing. The path is quoted so that spaces survive, and
		/// UseShellExecute false starts explorer.exe directly.
		/// </summary>
		private void menuItemFindTarget_Click(object sender, System.EventArgs e)
		{
			
			if ( listView1.SelectedItems.Count <= 0 )
			{
				return;
			}

			System.Diagnostics.Process pProcess = new System.Diagnostics.Process();
			string des = listView1.SelectedItems[0].Tag.ToString();
			if ( des == null )
			{
				return;
			}
			if ( System.IO.File.Exists( des ) )
			{
				pProcess.StartInfo =
						new System.Diagnostics.ProcessStartInfo("explorer.exe",
						"/select,\"" + des + "\"");
				pProcess.StartInfo.ErrorDialog = true;
				pProcess.StartInfo.ErrorDialogParentHandle = this.Handle;
				pProcess.StartInfo.CreateNoWindow = false;
				pProcess.StartInfo.UseShellExecute = false;
				pProcess.Start();
			}
		}

		/// <summary>
		/// Needs exactly one selection, which it opens the same way as the folder menu's Open item.
		/// </summary>
		private void listView2_DoubleClick(object sender, System.EventArgs e)
		{
			if ( listView2.SelectedItems.Count != 1 )
			{
				return;
			}
			foreach ( ListViewItem fi in listView2.SelectedItems )
			{
				string des = fi.Tag.ToString();

				if ( System.IO.File.Exists(des) || System.IO.Directory.Exists(des) || des.ToLower().StartsWith("http:")  )
				{
					System.Diagnostics.Process.Start("explorer.exe", des);
				}
			}
		}

		private void menuItemOpen2_Click(object sender, System.EventArgs e)
		{
			if ( listView2.SelectedItems.Count != 1 )
			{
				return;
			}
			foreach ( ListViewItem fi in listView2.SelectedItems )
			{
				string des = fi.Tag.ToString();

				if ( System.IO.File.Exists(des) || System.IO.Directory.Exists(des) || des.ToLower().StartsWith("http:")  )
				{
					System.Diagnostics.Process.Start("explorer.exe", des);
				}
			}
		}

		/// <summary>
		/// Copies the single selected folder path as plain text, unlike the file menu's file-drop
		/// copy.
		/// </summary>
		private void menuItemCopy2_Click(object sender, System.EventArgs e)
		{
			string selectedPath = null;
			if ( listView2.SelectedItems.Count != 1 )
			{
				return;
			}
			selectedPath = listView2.SelectedItems[0].Tag.ToString();
			DataObject iData = new DataObject(DataFormats.Text, selectedPath );
			Clipboard.SetDataObject(iData, true); 
		}

		private void listView2_MouseUp(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			if ( e.Button == MouseButtons.Right )
			{
				contextMenu1.Show(listView2, new System.Drawing.Point(e.X, e.Y));
			}
		}

		/// <summary>
		/// The same re-filter as a single left click in listView2_MouseClick.
		/// </summary>
		private void listView2_Click(object sender, System.EventArgs e)
		{
			if ( listView2.SelectedItems.Count == 1 )
			{
				if (!checkBoxSearch.Checked)
				{
					showFileHistory();
				}
				else
				{
					showFiles(magicSearch);
				}

			}
		}

		/// <summary>
		/// The same toggle rules as listView1_ColumnClick, applied to the folder list.
		/// </summary>
		private void listView2_ColumnClick(object sender, System.Windows.Forms.ColumnClickEventArgs e)
		{
			// Determine if clicked column is already the column that is being sorted.
			if ( e.Column == lvwColumnSorter2.SortColumn )
			{
				// Reverse the current sort direction for this column.
				if (lvwColumnSorter2.Order == System.Windows.Forms.SortOrder.Ascending)
				{
					lvwColumnSorter2.Order = System.Windows.Forms.SortOrder.Descending;
				}
				else
				{
					lvwColumnSorter2.Order = System.Windows.Forms.SortOrder.Ascending;
				}
			}
			else
			{
				// Set the column number that is to be sorted; default to ascending.
				lvwColumnSorter2.SortColumn = e.Column;
				lvwColumnSorter2.Order = System.Windows.Forms.SortOrder.Ascending;
			}

			// Perform the sort with these new sort options.
			listView2.Sort();
		}

		/// <summary>
		/// The same drag rules as listView1_ItemDrag, applied to the entries of the folder list.
		/// </summary>
		private void listView2_ItemDrag(object sender, System.Windows.Forms.ItemDragEventArgs e)
		{
			int count = listView2.SelectedItems.Count;
            
			if ( count <= 0 )
			{
				return;
			}

			string[] files = new string[count];
			  
			int i = 0;
			foreach ( ListViewItem item in listView2.SelectedItems )
			{

				if ( i < count  )
				{
					if ( System.IO.File.Exists( item.Tag.ToString() ) || System.IO.Directory.Exists(item.Tag.ToString()) )
					{
						files[i] = item.Tag.ToString();
					}
				}
				i++;
			}


			if ( files != null )
			{
				if ( ModifierKeys == Keys.Control)
				{
					DoDragDrop(new DataObject(DataFormats.FileDrop, files), DragDropEffects.Move);

				}
				else if ( ModifierKeys == Keys.Shift)
				{
					DoDragDrop(new DataObject(DataFormats.FileDrop, files), DragDropEffects.Link);
				}
				else
				{
					DoDragDrop(new DataObject(DataFormats.FileDrop, files), DragDropEffects.Copy);
				}

				listView2.Refresh();
			}
		}

        private void SearchBox_TextChanged(object sender, EventArgs e)
        {

            toolTip1.SetToolTip(SearchBox, "Press Enter Key After Entry");
        }

        /// <summary>
        /// Only Enter triggers a search: local history when Search Database is off, or the database
        /// search through buttonSearch_Click when it is on. Enter with an empty box does nothing.
        /// </summary>
        private void SearchBox_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (e.KeyChar != '\r') return; //Enter key pressed.

            if (!checkBoxSearch.Checked && (SearchBox.Text != "") && (SearchBox.Text != null))
            {
                showFileHistory();
            }
            else if (checkBoxSearch.Checked && (SearchBox.Text != "") && (SearchBox.Text != null))
            {
                buttonSearch_Click(sender, e);
            }
        }

        /// <summary>
        /// In local mode, a click in the box refreshes the history with the current text.
        /// </summary>
        private void SearchBox_Click(object sender, EventArgs e)
        {
            if (!checkBoxSearch.Checked)
            {
                showFileHistory();
            }
        }

        /// <summary>
        /// Search mode hides the history buttons and shows the engine, account and Files/Web/All
        /// options.
        /// </summary>
        private void checkBoxSearch_CheckStateChanged(object sender, EventArgs e)
        {
            if (checkBoxSearch.CheckState == CheckState.Checked)
            {
                this.refresh.Visible = false;
                this.clearButton.Visible = false;
                this.groupBox_MagicSearch.Visible = true;
            }
            else
            {
                this.refresh.Visible = true;
                this.clearButton.Visible = true;
                this.groupBox_MagicSearch.Visible = false;
            }
        }

        /// <summary>
        /// Local mode with text filters the history at once; local mode with an empty box does
        /// nothing. Database mode checks the text, engine and account, confirms with an exact
        /// string match that getAccountList still returns the account, then starts
        /// backgroundWorker2.
        /// </summary>
        private void buttonSearch_Click(object sender, EventArgs e)
        {
            if (!checkBoxSearch.Checked && (SearchBox.Text != "") && (SearchBox.Text != null))
            {
                showFileHistory();
            }
            else if (checkBoxSearch.Checked)
            {
                if (SearchBox.Text == "" || SearchBox.Text == null)
                {
                    System.Windows.Forms.MessageBox.Show("Please enter search text.");
                    return;
                }
                    
                if (comboBox_SqlSelection.SelectedItem == null || comboBox_SqlSelection.SelectedItem.ToString() == "")
                {
                    System.Windows.Forms.MessageBox.Show("Please select a database engine type from the '[select engine]' pull-down list.");
                    return;
                }
                if (databaseSelection.SelectedItem == null)
                {
                    System.Windows.Forms.MessageBox.Show("Please select an account from the '[select an account]' pull-down list.");
                    return;
                }
                bool acctFound = false;
                ArrayList accounts = MagicFolder_2in1.MagicFolder_2in1.getAccountList(comboBox_SqlSelection.SelectedItem.ToString());
                if (accounts == null || accounts.Count < 1)
                {
                    System.Windows.Forms.MessageBox.Show("Please select an account from the '[select an account]' pull-down list.");
                    return;
                }
                foreach (string user in accounts)
                {
                    if (user == databaseSelection.SelectedItem.ToString())
                    {
                        acctFound = true;
                        break;
                    }

                }
                if (!acctFound)
                {
                    System.Windows.Forms.MessageBox.Show("Please select an account from the '[select an account]' pull-down list.");
                    return;
                }

                // Search is disabled and Cancel shown before starting, so RunWorkerAsync is not
                // called again while the worker is busy, which would throw. Update() repaints the
                // window before the worker starts.
                this.progressBar2.Value = 0;
                this.Invalidate();
                this.buttonSearch.Enabled = false;
                this.button_searchCancel.Enabled = true;
                this.button_searchCancel.Visible = true;
                
                Update();

                backgroundWorker2.RunWorkerAsync();
               
            }
        }

        /// <summary>
        /// Shows the file-type library for the selected folder, sorted, with each type checked when
        /// it is in that folder's watch types. With no selection, the type list stays empty.
        /// </summary>
        private void checkedListBox_WatchFolders_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            string str = "";
            if (checkedListBox_WatchFolders.SelectedItems.Count > 0)
            {
                str = checkedListBox_WatchFolders.SelectedItems[0].ToString();
            }
            checkedListBox_WatchFileTypes.Items.Clear();
            if (str != null && str != "")
            {                   
                string fileTypesLib = userSetting.getFileTypesLibrary;
                // The library is a single '|'-separated string; ".doc|.pdf|.txt", for example,
                // gives three entries.
                string[] arr = fileTypesLib.Split('|');
                Array.Sort(arr);
                foreach (string tp in arr)
                {
                    // A type counts as watched if it is a whole entry of the folder's type string,
                    // so ".doc" does not show as checked when only ".docx" is watched.
                    if (UserSetting.hasFileType(userSetting.getFileWatchType(str), tp.ToLower()))
                    {
                        checkedListBox_WatchFileTypes.Items.Add(tp, true);
                    }
                    else
                    {
                        checkedListBox_WatchFileTypes.Items.Add(tp, false);
                    }
                }

            }
        }

        /// <summary>
        /// Rebuilds both check lists after the library or a folder's types change. The selected
        /// folder is read first, because clearing the folder list drops the selection. The type
        /// list is filled for that folder, then the folder list is refilled in sorted order.
        /// </summary>
        private void upDateCheckedListBox_WatchFolders()
        {
            string str = "";
            if (checkedListBox_WatchFolders.SelectedItems.Count > 0)
            {
                str = checkedListBox_WatchFolders.SelectedItems[0].ToString();
            }
            checkedListBox_WatchFileTypes.Items.Clear();
            checkedListBox_WatchFolders.Items.Clear();
            if (str != null && str != "")
            {                   
                
                string fileTypesLib = userSetting.getFileTypesLibrary;
                string[] arr = fileTypesLib.Split('|');
                Array.Sort(arr);
                try
                {
                    foreach (string tp in arr)
                    {
                        if (UserSetting.hasFileType(userSetting.getFileWatchType(str), tp.ToLower()))
                        {
                            checkedListBox_WatchFileTypes.Items.Add(tp, true);
                        }
                        else
                        {
                            checkedListBox_WatchFileTypes.Items.Add(tp, false);
                        }
                    }
                }
                catch (Exception e)
                {
                    string tmp = e.Message;
                }
            }

            IDictionaryEnumerator ienm = userSetting.GetWatchDirectories.GetEnumerator();

            string[] fld = new string[userSetting.GetWatchDirectories.Count];
            bool[] chk = new bool[userSetting.GetWatchDirectories.Count];

            int j = 0;
            while (ienm.MoveNext())
            {
                fld[j] = (string)ienm.Key;
                chk[j] = (bool)ienm.Value;
                j++;
            }
            //sorting
            Array.Sort(fld, chk);

            for (int i = 0; i < fld.Length; i++)
            {
                checkedListBox_WatchFolders.Items.Add(fld[i], chk[i]);
            }
        }

        private void panel_fileExtensionAdd_Paint(object sender, PaintEventArgs e)
        {

        }

        /// <summary>
        /// Opens the panel where extensions are typed; button1 applies them.
        /// </summary>
        private void button_AddWatchTypes_Click(object sender, EventArgs e)
        {
            panel_fileExtensionAdd.Visible = true;
        }

        /// <summary>
        /// Adds or removes the comma-separated extensions in the text box, both in the shared
        /// library and for the selected folder, then shows a summary and rebuilds the lists. A
        /// folder must be selected, and the panel is hidden either way.
        /// </summary>
        private void button1_Click(object sender, EventArgs e)
        {
            panel_fileExtensionAdd.Visible = false;
            if (checkedListBox_WatchFolders.SelectedItems.Count <= 0)
            {
                System.Windows.Forms.MessageBox.Show("You need to select (click) one of the folders on the left column. The file types to be added are specific to that folder.");
                return;
            }
            string folder = checkedListBox_WatchFolders.SelectedItems[0].ToString();

            string fileExts = textBox_FileExtensionAdd.Text;
            string[] arr = fileExts.Split(',');
            string unchangedExts = null;
            string changedExts = null;
            foreach (string extStr in arr)
            {
                string extStrNew = extStr.Trim();
                // An extension must start with '.' and be 4 or 5 characters long. ".doc" and
                // ".docx" pass, ".c" (2) and ".abcde" (6) fail, and "mpg" fails for lack of the
                // dot. Each failing entry gets its own message box.
                if (extStrNew.StartsWith(".") && extStrNew.Length > 3 && extStrNew.Length < 6)
                {
                    if (!this.checkBox_RemoveFileExtensions.Checked)
                    {

                        // Add mode: an extension new to the library is added and reported as
                        // changed, and one already there is reported as unchanged. Either way, it
                        // is then added to the folder's watch types when missing.
                        if (!UserSetting.hasFileType(userSetting.getFileTypesLibrary, extStrNew.ToLower()))
                        {
                            userSetting.addFileTypesLibrary(extStrNew.ToLower());
                            if (changedExts == null)
                            {
                                changedExts = "\"" + extStrNew + "\""; //changedExts is a string used to display in the message box.
                            }
                            else
                            {
                                changedExts = changedExts + ",\"" + extStrNew + "\""; //changedExts is a string used to display in the message box.
                            }
                        }
                        else
                        {
                            if (unchangedExts == null)
                            {
                                unchangedExts = extStrNew;
                            }
                            else
                            {
                                unchangedExts = unchangedExts + ",\"" + extStrNew + "\"";
                            }
                        }
                        if (!UserSetting.hasFileType(userSetting.getFileWatchType(folder.ToLower()), extStrNew.ToLower()))
                        {
                            userSetting.addFileWatchType(folder.ToLower(), extStrNew.ToLower()); //since the filetypes may not be already watched for this folder.
                        }


                    }
                    else
                    {
                        // Remove mode: the extension is taken out of the library, then out of this
                        // folder's watch types when it appears there.
                        if (UserSetting.hasFileType(userSetting.getFileTypesLibrary, extStrNew.ToLower()))
                        {
                            userSetting.removeFileTypesLibrary(extStrNew.ToLower());
                            if (changedExts == null)
                            {
                                changedExts = "\"" + extStrNew + "\""; //changedExts is a string used to display in the message box.
                            }
                            else
                            {
                                changedExts = changedExts + ",\"" + extStrNew + "\""; //changedExts is a string used to display in the message box.
                            }
                        }
                        else
                        {
                            if (unchangedExts == null)
                            {
                                unchangedExts = extStrNew;
                            }
                            else
                            {
                                unchangedExts = unchangedExts + ",\"" + extStrNew + "\"";
                            }
                        }
                        if (userSetting.getFileWatchType(folder.ToLower()).IndexOf(extStrNew.ToLower()) > -1)
                        {
                            userSetting.removeFileWatchType(folder.ToLower(), extStrNew.ToLower());
                        }
                    }
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show("\"" + extStrNew + "\"" + " is not a valid extension. Are you missing a \".\"?");
                }
            }
            // Summary example in add mode, with ".doc" already present and ".xyz" new: .doc
            // already in the list. Successfully added ".xyz".
            string summary = null;
            if (unchangedExts != null)
            {
                if (!this.checkBox_RemoveFileExtensions.Checked)
                {
                    summary = summary + unchangedExts + " already in the list.";
                }
                else
                {
                    summary = summary + unchangedExts + " not in the list.";
                }
            }
            if (changedExts != null)
            {
                if (!this.checkBox_RemoveFileExtensions.Checked)
                {
                    summary = summary + " Successfully added " + changedExts + ".";
                }
                else
                {
                    summary = summary + " Successfully removed " + changedExts + ".";
                }
            }
            if (summary != null)
            {

                System.Windows.Forms.MessageBox.Show(summary);

            }
            upDateCheckedListBox_WatchFolders();
        }

        /// <summary>
        /// Adds the folder chosen in the dialog as a checked watch folder and rebuilds the sorted
        /// list. Nothing changes while SelectedPath is empty.
        /// </summary>
        private void button_AddWatchFolders_Click(object sender, EventArgs e)
        {
            folderBrowserDialog1.ShowDialog();
            string folder = folderBrowserDialog1.SelectedPath;

            if (folder != null && folder != "")
            {
                checkedListBox_WatchFolders.Items.Clear();
                userSetting.addWatchDirectory(folder, true);
                IDictionaryEnumerator ienm = userSetting.GetWatchDirectories.GetEnumerator();

                string[] fld = new string[userSetting.GetWatchDirectories.Count];
                bool[] chk = new bool[userSetting.GetWatchDirectories.Count];

                int j = 0;
                while (ienm.MoveNext())
                {
                    fld[j] = (string)ienm.Key;
                    chk[j] = (bool)ienm.Value;
                    j++;
                }
                //sorting
                Array.Sort(fld, chk);

                for (int i = 0; i < fld.Length; i++)
                {
                    checkedListBox_WatchFolders.Items.Add(fld[i], chk[i]);
                    // The entry equal to the lowercased chosen folder is selected, which refreshes
                    // the file-type list through SelectedIndexChanged.
                    if (fld[i]== folder.ToLower())
                    {
                        checkedListBox_WatchFolders.SelectedIndex = i;
                    }
                }
            }
        }

        private void folderBrowserDialog1_HelpRequest(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// ItemCheck fires before the change, so CurrentValue is the old state and the new one,
        /// !status, is stored. Example: ticking an unchecked folder passes true.
        /// </summary>
        private void checkedListBox_WatchFolders_ItemCheck(object sender, ItemCheckEventArgs e)
        {
            bool status = e.CurrentValue == CheckState.Checked;           
            userSetting.checkWatchDirectory(checkedListBox_WatchFolders.Items[e.Index].ToString(), !status);
        }

        /// <summary>
        /// Adds or removes one type for the selected folder as its box is ticked or cleared.
        /// Nothing is stored when no folder is selected.
        /// </summary>
        private void checkedListBox_WatchFileTypes_ItemCheck(object sender, ItemCheckEventArgs e)
        {
            if (checkedListBox_WatchFolders.SelectedItems.Count <= 0)
            {
                return;
            }
            // An index past the end of the type list is ignored.
            if (e.Index >= checkedListBox_WatchFileTypes.Items.Count)
            {
                return;
            }

            string folder = checkedListBox_WatchFolders.SelectedItems[0].ToString();
            string fileType = checkedListBox_WatchFileTypes.Items[e.Index].ToString();
            // CurrentValue Unchecked means the type is becoming checked, so it is added to the
            // folder's watch list.
            if (e.CurrentValue == CheckState.Unchecked)
            {
                userSetting.addFileWatchType(folder, fileType);
            }
            else
            {
                userSetting.removeFileWatchType(folder, fileType);
            }

        }

        /// <summary>
        /// Removes the selected folder, lowercased, from the settings and rebuilds the sorted
        /// folder list. Without a selection, it only shows a hint.
        /// </summary>
        private void button_RemoveWatcherFolders_Click(object sender, EventArgs e)
        {
            string folder;
            if (checkedListBox_WatchFolders.SelectedItems.Count > 0)
            {
                folder = checkedListBox_WatchFolders.SelectedItems[0].ToString();
                userSetting.removeWatchDirectory(folder.ToLower());
            }
            else
            {
                System.Windows.Forms.MessageBox.Show("Select one of the folders below then click this button to remove it from the list.");
                return;            
            }
            checkedListBox_WatchFolders.Items.Clear();
            IDictionaryEnumerator ienm = userSetting.GetWatchDirectories.GetEnumerator();

            string[] fld = new string[userSetting.GetWatchDirectories.Count];
            bool[] chk = new bool[userSetting.GetWatchDirectories.Count];

            int j = 0;
            while (ienm.MoveNext())
            {
                fld[j] = (string)ienm.Key;
                chk[j] = (bool)ienm.Value;
                j++;
            }
            //sorting
            Array.Sort(fld, chk);

            for (int i = 0; i < fld.Length; i++)
            {
                checkedListBox_WatchFolders.Items.Add(fld[i], chk[i]);
            }
              
        }

        private void checkedListBox_WatchFileTypes_SelectedIndexChanged(object sender, EventArgs e)
        {

            if(this.checkedListBox_WatchFileTypes.SelectedItems.Count > 0)
            {
                
            }
        }

        /// <summary>
        /// Applies the upload setting. The engine and account must be chosen, and getAccountList
        /// for that engine must still return the account (exact string match). The result of
        /// activateUserSetting is reported, then the settings are saved, and a save failure gets
        /// its own message.
        /// </summary>
        private void buttonActivate_Click(object sender, EventArgs e)
        {
            if (combox_sqlEngineType.SelectedItem == null)
            {
                System.Windows.Forms.MessageBox.Show("Please select a valid database engineType from the 'select a database engine' pull-down list.");
                return;
            }
            if (combox_sqlEngineType.SelectedItem.ToString() == "")
            {
                System.Windows.Forms.MessageBox.Show("Please select a valid database engineType from the 'select a database engine' pull-down list.");
                return;
            }
            if (comboBox_MagicFolder_Syn.SelectedItem == null)
            {
                System.Windows.Forms.MessageBox.Show("Please select a account from the '[select an account]' pull pull-down list");
                return;
            }
            ArrayList accounts = MagicFolder_2in1.MagicFolder_2in1.getAccountList(combox_sqlEngineType.SelectedItem.ToString());
            if (accounts == null)
            {
                System.Windows.Forms.MessageBox.Show("Please select a account from the '[select an account]' pull pull-down list");
                return;
            }
            if (accounts.Count < 1)
            {
                System.Windows.Forms.MessageBox.Show("Please select a account from the '[select an account]' pull pull-down list");
                return;
            }
            bool acctFound = false;
            foreach (string user in accounts)
            {
                if (user == comboBox_MagicFolder_Syn.SelectedItem.ToString())
                {
                    acctFound = true;
                    break;
                }

            }
            if (!acctFound)
            {
                System.Windows.Forms.MessageBox.Show("Please select a account from the '[select an account]' pull pull-down list");
                return;
            }

            if (userSetting.activateUserSetting())
            {
                System.Windows.Forms.MessageBox.Show("Your new setting has been loaded successfully.");
            }
            else
            {
                System.Windows.Forms.MessageBox.Show("While loading the new setting, we encountered an issue. Please review your setting and try again.");
                    
            }
            try
            {
                userSetting.saveSettingToFile(configFileName);                
            }
            catch
            {
                System.Windows.Forms.MessageBox.Show("Failed to save setup file "+ configFileName + " in folder " + System.Environment.CurrentDirectory.ToLower() + ". " + "Please check your permission for writting to this directory or whether the disc is full.");
            }
        }

        /// <summary>
        /// Deactivates the current setting. buttonActivate or a new choice in the upload account
        /// combo activates it again.
        /// </summary>
        private void button_Pause_Click(object sender, EventArgs e)
        {

            userSetting.deactivateUserSetting();
            
        }

        /// <summary>
        /// Resets to defaults only when a settings file exists. The file is copied to the same name
        /// plus "(old)", overwriting an earlier backup, then deleted, and errors in either step are
        /// ignored. The setting is then deactivated and reset, applied again through
        /// buttonActivate_Click, which saves a new file when its checks pass, and the form is
        /// reloaded with Form1_Load.
        /// </summary>
        private void button2_Click(object sender, EventArgs e)
        {
            if (File.Exists(configFileName))
            {
                try
                {
                    File.Copy(configFileName, configFileName + "(old)", true);
                    File.Delete(configFileName);
                }
                catch { }
                userSetting.deactivateUserSetting();
                userSetting.setToDefault();
                buttonActivate_Click(sender, e);
                Form1_Load(sender, e);
            }
        }

        /// <summary>
        /// A new upload account hides the red-arrow prompt, stores account and engine, saves the
        /// settings, gives both to every file watcher and activates the setting. With nothing
        /// selected, empty strings are stored.
        /// </summary>
        private void comboBox_MagicFolder_Syn_SelectedIndexChanged(object sender, EventArgs e)
        {
            pictureBox_redArrow.Visible = false;
            panel_redArrow_text.Visible = false;
            if (this.combox_sqlEngineType.SelectedIndex > -1)
            {
                userSetting.SQLType = this.combox_sqlEngineType.Items[this.combox_sqlEngineType.SelectedIndex].ToString();
            }
            string acct = this.comboBox_MagicFolder_Syn.SelectedIndex < 0 ? "" : (string)this.comboBox_MagicFolder_Syn.Items[this.comboBox_MagicFolder_Syn.SelectedIndex];
            string db = this.combox_sqlEngineType.SelectedIndex < 0 ? "" : (string)this.combox_sqlEngineType.Items[this.combox_sqlEngineType.SelectedIndex];
            userSetting.SQLAccount = acct;
            userSetting.SQLType = db;
            userSetting.saveSettingToFile(configFileName);

            //notify the filewatcher object.
            if (userSetting.fileWatcher != null && userSetting.fileWatcher.Length > 0)
            {
                for (int i = 0; i < userSetting.fileWatcher.Length; i++)
                {
                    userSetting.fileWatcher[i].sqlAccount = acct;
                    userSetting.fileWatcher[i].sqlType = db;
                }
            }
            userSetting.activateUserSetting();
            
        }

        private void groupBox5_Enter(object sender, EventArgs e)
        {

        }
        #endregion

        /// <summary>
        /// The same re-filter as the single-click path in listView2_MouseClick.
        /// </summary>
        private void listView2_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (listView2.SelectedItems.Count == 1)
            {
                
                if (!checkBoxSearch.Checked)
                {
                    showFileHistory();
                }
                else
                {
                    showFiles(magicSearch);
                }
               

            }
        }

        /// <summary>
        /// Done only hides the window; the process keeps running.
        /// </summary>
        private void button_Hide_Click(object sender, EventArgs e)
        {
            this.Visible = false;
        }

        /// <summary>
        /// Stores the search account and engine when they are set, and saves the settings file on
        /// every change.
        /// </summary>
        private void databaseSelection_SelectedIndexChanged(object sender, EventArgs e)
        {
            string acct = databaseSelection.SelectedItem == null ? null : databaseSelection.SelectedItem.ToString();
            string db = comboBox_SqlSelection.SelectedItem == null ? null : comboBox_SqlSelection.SelectedItem.ToString();
            if (acct != null && acct != "")
            {
                userSetting.SQLAccount_search = acct;
            }
            if (db != null && db != "")
            {
                userSetting.SQLType_search = db;
            }

            userSetting.saveSettingToFile(configFileName);         
           
        }


        /// <summary>
        /// This is the selectAll/DEselect All button.
        /// </summary>
        private void button_checkall_Click(object sender, EventArgs e)
        {

            // The flag flips before the checks, then every type is set to the new state.
            // SetItemChecked raises ItemCheck, so checkedListBox_WatchFileTypes_ItemCheck adds or
            // removes each changed type for the selected folder.
            allchecked = !allchecked;
            string folderName = checkedListBox_WatchFolders.SelectedItem == null ? null : checkedListBox_WatchFolders.SelectedItem.ToString();
            if (folderName == null || folderName == "" || checkedListBox_WatchFileTypes.Items.Count < 1)
            {
                System.Windows.Forms.MessageBox.Show("Please select a watch folder.");
                return;
            }
            ArrayList addFileTypesList = new ArrayList();         
            if (checkedListBox_WatchFileTypes.Items != null)
            {
                for (int i = 0; i < checkedListBox_WatchFileTypes.Items.Count; i++)
                {
                    if (allchecked)
                    {
                        checkedListBox_WatchFileTypes.SetItemChecked(i, true); //this does not cause the SelectIndexChanged be issued. 
                    }
                    else
                    {
                        checkedListBox_WatchFileTypes.SetItemChecked(i, false); //this does not cause the SelectIndexChanged be issued.
                    }
                }
            }
        }

        /// <summary>
        /// Checks the old-path box, engine and account, then turns the old path into a folder path
        /// ending in '\'. A path with an extension is cut to its directory, so c:\work\a.txt
        /// becomes c:\work\. Path.IsPathRooted throws on some invalid characters, which the catch
        /// turns into a message.
        /// </summary>
        private void button3_Click(object sender, EventArgs e)
        {
            if (richTextBox_oldpath.Text == null || richTextBox_oldpath.Text == "")
            {
                System.Windows.Forms.MessageBox.Show("Please enter the old Windows folder location that is no longer valid.");
            }
            try
            {
                if (!Path.IsPathRooted(richTextBox_oldpath.Text))
                {
                    System.Windows.Forms.MessageBox.Show("The folder location you have entered does not appear to be a valid folder path. An example of valid folder path is 'c:\\projects\\task A'.");
                    return;
                }
            }
            catch
            {
                System.Windows.Forms.MessageBox.Show("The folder location you have entered does not appear to be a valid folder path. An example of valid folder path is 'c:\\projects\\task A'.");
                return;
            }

            if (comboBox_SQLType_UpdateFolder.SelectedItem == null || comboBox_SQLType_UpdateFolder.SelectedItem.ToString() == "")
            {
                System.Windows.Forms.MessageBox.Show("Please select a database engine type from the '[select engine]' pull-down list.");
                return;
            }
            if (comboBox_Account_UpdateFolder.SelectedItem == null)
            {
                System.Windows.Forms.MessageBox.Show("Please select an account from the '[select an account]' pull-down list.");
                return;
            }
            bool acctFound = false;
            ArrayList accounts = MagicFolder_2in1.MagicFolder_2in1.getAccountList(comboBox_SQLType_UpdateFolder.SelectedItem.ToString());
            if (accounts == null || accounts.Count < 1)
            {
                System.Windows.Forms.MessageBox.Show("Please select an account from the '[select an account]' pull-down list.");
                return;
            }
            foreach (string user in accounts)
            {
                if (user == comboBox_Account_UpdateFolder.SelectedItem.ToString())
                {
                    acctFound = true;
                    break;
                }

            }
            if (!acctFound)
            {
                System.Windows.Forms.MessageBox.Show("Please select an account from the '[select an account]' pull-down list.");
                return;
            }
           
            if (System.IO.Path.GetExtension(richTextBox_oldpath.Text) != "")
            {
                richTextBox_oldpath.Text = Path.GetDirectoryName(richTextBox_oldpath.Text);
            }

            ArrayList OrginalFileIDandPaths = new ArrayList();
            if (!richTextBox_oldpath.Text.EndsWith("\\"))
            {
                richTextBox_oldpath.Text = richTextBox_oldpath.Text + "\\";
            }
            
            
        }

        /// <summary>
        /// Starts the folder-path replacement for the chosen account. The old and new paths must
        /// differ (ignoring case) and both must be rooted. Engine and account are checked as in the
        /// search, and the user must confirm, because the change cannot be undone.
        /// </summary>
        private void button5_Click(object sender, EventArgs e)
        {
            if (richTextBox_newpath.Text != null && richTextBox_newpath.Text != "" && richTextBox_oldpath.Text != null)
            {
                if (richTextBox_newpath.Text.ToLower() == richTextBox_oldpath.Text.ToLower())
                {
                    System.Windows.Forms.MessageBox.Show("The file path in (2) and (3) entries are the same. Please check then try again.");
                    return;
                }
            }
            else
            {
                System.Windows.Forms.MessageBox.Show("Please enter the NEW Windows folder location where files are moved.");
                return;
            }

            try
            {
                if (!Path.IsPathRooted(richTextBox_oldpath.Text))
                {
                    System.Windows.Forms.MessageBox.Show("The 'OLD folder location' you have entered does not appear to be a valid folder path. An example of valid folder path is 'c:\\projects\\task A'.");
                    return;
                }
            }
            catch
            {
                System.Windows.Forms.MessageBox.Show("The 'OLD folder location' you have entered does not appear to be a valid folder path. An example of valid folder path is 'c:\\projects\\task A'.");
                return;
            }


            try
            {
                if (!Path.IsPathRooted(richTextBox_newpath.Text))
                {
                    System.Windows.Forms.MessageBox.Show("The 'NEW folder location' you have entered does not appear to be a valid folder path. An example of valid folder path is 'c:\\projects\\task A'.");
                    return;
                }
            }
            catch
            {
                System.Windows.Forms.MessageBox.Show("The 'NEW folder location' you have entered does not appear to be a valid folder path. An example of valid folder path is 'c:\\projects\\task A'.");
                return;
            }
            if (comboBox_SQLType_UpdateFolder.SelectedItem == null || comboBox_SQLType_UpdateFolder.SelectedItem.ToString() == "")
            {
                System.Windows.Forms.MessageBox.Show("Please select a database engine type from the '[select engine]' pull-down list.");
                return;
            }
            if (comboBox_Account_UpdateFolder.SelectedItem == null)
            {
                System.Windows.Forms.MessageBox.Show("Please select an account from the '[select an account]' pull-down list.");
                return;
            }
            bool acctFound = false;
            ArrayList accounts = MagicFolder_2in1.MagicFolder_2in1.getAccountList(comboBox_SQLType_UpdateFolder.SelectedItem.ToString());
            if (accounts == null || accounts.Count < 1)
            {
                System.Windows.Forms.MessageBox.Show("Please select an account from the '[select an account]' pull-down list.");
                return;
            }
            foreach (string user in accounts)
            {
                if (user == comboBox_Account_UpdateFolder.SelectedItem.ToString())
                {
                    acctFound = true;
                    break;
                }

            }
            if (!acctFound)
            {
                System.Windows.Forms.MessageBox.Show("Please select an account from the '[select an account]' pull-down list.");
                return;
            }

            try
            {

                richTextBox_processMessage.Text = "";
                DialogResult diagres = System.Windows.Forms.MessageBox.Show("You may NOT reverse this operation. Please backup database by clicking the 'Toolbox' then 'Backup Database'. \nYou can then import the database using the 'Import Database' tool in the Toolbox if it does not go as you expected. Do you want to continue?", "Before you proceed...", MessageBoxButtons.YesNo);
                if (diagres == DialogResult.No)
                {
                    return;
                }


                // Example: c:\Projects\B becomes c:\Projects\B\.
                if (!richTextBox_newpath.Text.EndsWith("\\"))
                {
                    richTextBox_newpath.Text = richTextBox_newpath.Text + "\\";
                }
                // Update is disabled while the job runs, so RunWorkerAsync is not called on a busy
                // worker; Cancel is enabled for the same span.
                button_Update.Enabled = false;
                button_UpdateCancel.Enabled = true;
                progressBar1.Value = 0;
                // The four strings are handed over as the worker's argument in the order engine,
                // account, old path, new path, which matches args[0] to args[3] in
                // backgroundWorker1_DoWork.
                backgroundWorker1.RunWorkerAsync(new string[] { comboBox_SQLType_UpdateFolder.Text, comboBox_Account_UpdateFolder.Text, richTextBox_oldpath.Text, richTextBox_newpath.Text }); 
            }
            catch (Exception)
            {
            }
        }

        private void contextMenu1_Popup(object sender, EventArgs e)
        {
        }

        private void copyToolStripMenuItem_Click(object sender, EventArgs e)
        {
        }

        private void pasteToolStripMenuItem_Click(object sender, EventArgs e)
        {
        }
        /// <summary>
        /// Set from the sender inside each DoWork and used by the Cancel buttons. Once a run has
        /// started, they refer to backgroundWorker1 and backgroundWorker2.
        /// </summary>
        BackgroundWorker worker1 = null, worker2 = null;
        /// <summary>
        /// Signature of backgroundWorker2_DoWork, used to re-enter it through Control.Invoke.
        /// </summary>
        delegate void safeInvoker_backgroundWorker_DoWork(object sender, DoWorkEventArgs e);
        private void backgroundWorker1_DoWork(object sender, DoWorkEventArgs e)
        {
            // Runs on the worker's thread, so the window stays responsive and Cancel can be
            // clicked. The engine, account and paths were read on the UI thread by button5_Click
            // and come in e.Argument.
            string[] args = (string[])e.Argument;
            worker1 = sender as BackgroundWorker;          
            ELVETIA.SQLTalk.ReplaceFilesFolder(args[0], args[1], args[2], args[3], worker1, e);           
        }

        /// <summary>
        /// Runs on the UI thread when the replacement ends, whether it finished, was cancelled or
        /// failed. It resets the buttons and shows the same completion text in each case.
        /// </summary>
        private void worker1_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            button_Update.Enabled = true;
            button_UpdateCancel.Enabled = false;
            richTextBox_processMessage.Text = "Process completed.";
            progressBar1.Value = 0;
        }

        /// <summary>
        /// The percentage is reported by ReplaceFilesFolder. ProgressBar.Value accepts 0 to 100 in
        /// the default range, and values outside it throw.
        /// </summary>
        private void worker1_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            progressBar1.Value = e.ProgressPercentage;
            richTextBox_processMessage.Text = "Processing..." + "It is " + e.ProgressPercentage + "% done.";
        }

        /// <summary>
        /// CancelAsync only sets CancellationPending. Noticing it is up to ReplaceFilesFolder,
        /// which received the worker and e.
        /// </summary>
        private void button_UpdateCancel_Click(object sender, EventArgs e)
        {
            worker1.CancelAsync();
            button_UpdateCancel.Enabled = false;
        }

        /// <summary>
        /// Runs the database search. Invoke moves the whole body onto the UI thread, where the
        /// radio buttons, search text and combos can be read, and the worker thread waits until it
        /// returns. Results are combined in the order files, web, folders and stored in e.Result
        /// for worker2_RunWorkerCompleted.
        /// </summary>
        private void backgroundWorker2_DoWork(object sender, DoWorkEventArgs e)
        {
            if (this.InvokeRequired)
            {
                this.Invoke(new safeInvoker_backgroundWorker_DoWork(backgroundWorker2_DoWork), sender, e);
            }
            else // control is safe.
            {
                worker2 = sender as BackgroundWorker;

                ArrayList ret = new ArrayList();
                ArrayList magicFileArr = null;
                ArrayList magicWebArr = null;
                ArrayList magicFolderArr = null;
             
                // All searches files, web and folders; Files searches files and folders; Web
                // searches web entries only.
                if (this.radioButton_All.Checked)
                {
                    magicFileArr = ELVETIA.SQLTalk.SearchMagicFiles(this.SearchBox.Text, comboBox_SqlSelection.SelectedItem.ToString(), this.databaseSelection.SelectedItem.ToString(), worker2, e);
                    magicWebArr = ELVETIA.SQLTalk.SearchMagicWeb(this.SearchBox.Text, comboBox_SqlSelection.SelectedItem.ToString(), this.databaseSelection.SelectedItem.ToString(), worker2, e);
                    magicFolderArr = ELVETIA.SQLTalk.SearchMagicFolders(this.SearchBox.Text, comboBox_SqlSelection.SelectedItem.ToString(), this.databaseSelection.SelectedItem.ToString(), worker2, e);
                }
                else
                {

                    if (this.radioButton_Files.Checked)
                    { //means search Files only
                        magicFileArr = ELVETIA.SQLTalk.SearchMagicFiles(this.SearchBox.Text, comboBox_SqlSelection.SelectedItem.ToString(), this.databaseSelection.SelectedItem.ToString(), worker2, e);
                        magicFolderArr = ELVETIA.SQLTalk.SearchMagicFolders(this.SearchBox.Text, comboBox_SqlSelection.SelectedItem.ToString(), this.databaseSelection.SelectedItem.ToString(), worker2, e);
                    }
                    if (this.radioButton_Web.Checked)
                    {
                        magicWebArr = ELVETIA.SQLTalk.SearchMagicWeb(this.SearchBox.Text, comboBox_SqlSelection.SelectedItem.ToString(), this.databaseSelection.SelectedItem.ToString(), worker2, e);
                    }
                }
                if (magicFileArr != null)
                {
                    ret.AddRange(magicFileArr);
                }
                if (magicWebArr != null)
                {
                    ret.AddRange(magicWebArr);

                }
                if (magicFolderArr != null)
                {
                    ret.AddRange(magicFolderArr);

                }
                e.Result = ret;
                // An empty result is reported here. The completion handler still clears the old
                // results and, through showFiles, both lists.
                if (ret.Count < 1)
                {
                    System.Windows.Forms.MessageBox.Show("No items found under search term '" + this.SearchBox.Text + "'.");
                }
            }
        }

        /// <summary>
        /// On the UI thread, replaces magicSearch with the new results, shows them, and restores
        /// the Search and Cancel buttons and the progress bar.
        /// </summary>
        private void worker2_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            ArrayList arreturned = (ArrayList)(e.Result);
            this.magicSearch.Clear();
            if (arreturned != null)
            {
                magicSearch.AddRange(arreturned);
                this.showFiles(arreturned);
            }   
            buttonSearch.Enabled = true;
            button_searchCancel.Visible = false;
            button_searchCancel.Enabled = false;
            progressBar2.Value = 0;
        }

        /// <summary>
        /// The same 0 to 100 range rule as progressBar1 applies to the search percentage.
        /// </summary>
        private void worker2_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            progressBar2.Value = e.ProgressPercentage;
        }

        /// <summary>
        /// Asks the running search to stop; the search methods received worker2 and e so they can
        /// see the request.
        /// </summary>
        private void button_searchCancel_Click(object sender, EventArgs e)
        {
            worker2.CancelAsync();
            button_searchCancel.Enabled = false;
        }


    }   
}
