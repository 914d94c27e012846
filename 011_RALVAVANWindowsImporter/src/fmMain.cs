using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using System.Threading;
using FileExtractor;

namespace RALVAVAN.WindowsImporter
{
	/// <summary>
	/// Main window. A folder scan and an upload each run on their own background thread, both held
	/// in m_WorkerThread, so only one job runs at a time. Every handler that starts work first
	/// checks that this thread is not alive.
	/// </summary>
	public class fmMain : System.Windows.Forms.Form
	{
        public static string RALVAVAN_Account="";
        public static string RALVAVAN_Engine="";

        private System.Windows.Forms.Button button_IE;
        public static string pathToXML;

        private System.Threading.ManualResetEvent m_EventStopThread;
        private System.Threading.ManualResetEvent m_EventThreadStopped;

        private uint TotalFolders;
        private uint TotalFiles;

        private System.Threading.Thread m_WorkerThread = null;

        private bool isInterrupted = false;
        public string xmlFilename = "";
        public static string userSelectedFolder="";

        #region Form Controls Variables
        private System.Windows.Forms.FolderBrowserDialog folderBrowserDlg;
		private System.Windows.Forms.Button btnChooseFolder;
		private System.Windows.Forms.TextBox txtXml;
		private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label lblXmlFilename;
        private System.Windows.Forms.Button btnClose;
        private System.Windows.Forms.Label lblProcessedInformation;
        private System.Windows.Forms.RadioButton radioButton_folderonly;
        private System.Windows.Forms.RadioButton radioButton_All;
        private System.ComponentModel.Container components = null;
        #endregion

				public fmMain()
				{

            InitializeComponent();

            // These events are static and are raised on the upload thread, so each handler
            // marshals itself onto the UI thread before touching controls.
            MagicFolderCreator.UploadToRalvavan.magicFolderUploadingEvent += new MagicFolderCreator.UploadToRalvavan.MagicFolderUploadingEventDelegate(UploadToRalvavan_magicFolderUploadingEvent);
            MagicFolderCreator.UploadToRalvavan.magicFolderUploading_ErrorEvent += new MagicFolderCreator.UploadToRalvavan.MagicFolderUploadingErrorEventDelegate(UploadToRalvavan_magicFolderUploading_ErrorEvent);
            MagicFolderCreator.UploadToRalvavan.magicFolderUploadingCompleteEvent += new MagicFolderCreator.UploadToRalvavan.MagicFolderUploadingCompleteEventDelegate(UploadToRalvavan_magicFolderUploadingCompleteEvent);

            this.FormClosing += new FormClosingEventHandler(fmMain_FormClosing);

            // Both events are created once and shared. The same pair goes to FileExtractor now and
            // to UploadToRalvavan through Upload, so one stop signal ends whichever job is running.
            m_EventStopThread    = new System.Threading.ManualResetEvent(false);
            m_EventThreadStopped = new System.Threading.ManualResetEvent(false);
            FileExtractor.FileExtractor.StopUploading = m_EventStopThread;
            FileExtractor.FileExtractor.UploadingHasStopped = m_EventThreadStopped;

            radioButton_folderonly.Checked = true;
            radioButton_folderonly.CheckedChanged += new EventHandler(radioButton_folderonly_CheckedChanged);
            radioButton_All.CheckedChanged += new EventHandler(radioButton_All_CheckedChanged);
				}

        /// <summary>
        /// An empty xmlFilename fails File.Exists, so the next request rescans instead of reusing a
        /// report made in the other mode. While a job runs, the filename is kept.
        /// </summary>
        void radioButton_All_CheckedChanged(object sender, EventArgs e)
        {
            if (m_WorkerThread != null && m_WorkerThread.IsAlive)
            {
                MessageBox.Show("A previous request is in progress. The changes will not be effective until it has finished..");
                return;
            }
            xmlFilename = "";
        }

        void radioButton_folderonly_CheckedChanged(object sender, EventArgs e)
        {
            if (m_WorkerThread != null && m_WorkerThread.IsAlive)
            {
                MessageBox.Show("A previous request is in progress. The changes will not be effective until it has finished..");
                return;
            }
            xmlFilename = "";
        }

        delegate void safeInvoker1();

        void UploadToRalvavan_magicFolderUploadingCompleteEvent()
        {
            if (this.InvokeRequired)
            {
                this.Invoke(new safeInvoker1(UploadToRalvavan_magicFolderUploadingCompleteEvent), new object[] { });
                return;
            }

            // Appends, so the banner sits below the last progress text.
            lblProcessedInformation.Text += "\n********** Complete Uploading **********";

        }

        /// <summary>
        /// Sets isInterrupted before signalling, so the completion prompt reads "Interrupted". The
        /// loop polls in 100 ms steps and pumps messages, because the worker's Invoke calls need
        /// the UI thread to process them before the worker can reach its stop point.
        /// </summary>
        void stopWorkerThread()
        {
            if (m_WorkerThread != null && m_WorkerThread.IsAlive)
            {
                this.isInterrupted = true;
                System.Windows.Forms.MessageBox.Show("Termination for the background process has been sent. Please wait for the process to stop...");
                m_EventStopThread.Set();
                while (m_WorkerThread.IsAlive)
                {
                    // Returns once the worker signals it has stopped, even if the thread has not
                    // yet fully exited.
                    if (System.Threading.WaitHandle.WaitAll(new System.Threading.ManualResetEvent[] { m_EventThreadStopped }, 100, true))  // force exit the thread.
                    {
                        return;
                    }
                    Application.DoEvents();
                }
            }
        }

        /// <summary>
        /// Answering No cancels the close and leaves the job running.
        /// </summary>
        void fmMain_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (m_WorkerThread != null && m_WorkerThread.IsAlive)
            {
                DialogResult result = MessageBox.Show("A background process is in progress. Ok to terminate the process?", "Terminating RALVAVAN Window Import",
                                                      MessageBoxButtons.YesNo);
                if (result == DialogResult.Yes)
                {
                    stopWorkerThread();
                }
                else
                {
                    e.Cancel = true;
                }
            }
        }

        void UploadToRalvavan_magicFolderUploadingEvent(int folderCounts_, int fileCounts_, string folderPath)
        {
            if (this.InvokeRequired)
            {
                UISafeCallback3 d = new UISafeCallback3(UploadToRalvavan_magicFolderUploadingEvent);
                this.Invoke(d, new object[] { folderCounts_, fileCounts_, folderPath });
                return;
            }
            // TotalFolders comes from the last completed scan in this session and is 0 before any
            // scan, e.g. "Folders: 12 of 40".
            lblProcessedInformation.Text = "Uploading the folder:\n" + folderPath + "\n\n" +
                                           "   Folders: " + folderCounts_ + " of " + TotalFolders + "\n" +
                                           "   Files in the last folder: " + fileCounts_;
            Refresh();
        }

        void UploadToRalvavan_magicFolderUploading_ErrorEvent(MagicFolderCreator.UploadToRalvavan.ERROR error)
        {
            if (this.InvokeRequired)
            {
                UISafeCallback4 d = new UISafeCallback4(UploadToRalvavan_magicFolderUploading_ErrorEvent);
                this.Invoke(d, new object[] { error });
                return;
            }
            // Account and connection errors return before xmlFilename is cleared, so the same
            // report can be uploaded again. Any other error clears it and forces a rescan.
            if (error == MagicFolderCreator.UploadToRalvavan.ERROR.ACCOUNT_DOES_NOT_EXIT)
            {
                MessageBox.Show("Account '" + RALVAVAN_Account+"' does not exist in database engine type '"+RALVAVAN_Engine+"'.");
                return;
            }
            else if (error == MagicFolderCreator.UploadToRalvavan.ERROR.CANNOT_CONNECT_SERVER)
            {
                return; // should have displayed the msg already
            }
            xmlFilename = "";
            MessageBox.Show("An error has occurred during uploading to RALVAVAN database. Error: " + error);
        }
				/// <summary>
				/// Clean up any resources being used.
				/// </summary>
				protected override void Dispose( bool disposing )
				{
					if( disposing )
							{
								if (components != null) 
                    {
							    components.Dispose();
                    }
							}
					base.Dispose( disposing );
				}

				#region Windows Form Designer generated code
				/// <summary>
				/// This method is required for Windows Forms designer support.
				/// Do not change the method contents inside the source code editor. The Forms designer might
				/// not be able to load this method if it was changed manually.
				/// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(fmMain));
            this.folderBrowserDlg = new System.Windows.Forms.FolderBrowserDialog();
            this.btnChooseFolder = new System.Windows.Forms.Button();
            this.txtXml = new System.Windows.Forms.TextBox();
            this.label1 = new System.Windows.Forms.Label();
            this.lblXmlFilename = new System.Windows.Forms.Label();
            this.btnClose = new System.Windows.Forms.Button();
            this.lblProcessedInformation = new System.Windows.Forms.Label();
            this.button_IE = new System.Windows.Forms.Button();
            this.radioButton_folderonly = new System.Windows.Forms.RadioButton();
            this.radioButton_All = new System.Windows.Forms.RadioButton();
            this.SuspendLayout();
            // 
            // folderBrowserDlg
            // 
            this.folderBrowserDlg.Description = "Select a Windows folder to be imported to RALVAVAN database:";
            // 
            // btnChooseFolder
            // 
            this.btnChooseFolder.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnChooseFolder.BackColor = System.Drawing.Color.Gold;
            this.btnChooseFolder.Location = new System.Drawing.Point(326, 9);
            this.btnChooseFolder.Name = "btnChooseFolder";
            this.btnChooseFolder.Size = new System.Drawing.Size(104, 23);
            this.btnChooseFolder.TabIndex = 0;
            this.btnChooseFolder.Text = "Browse a Folder";
            this.btnChooseFolder.UseVisualStyleBackColor = false;
            this.btnChooseFolder.Click += new System.EventHandler(this.btnChooseFolder_Click);
            // 
            // txtXml
            // 
            this.txtXml.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.txtXml.CausesValidation = false;
            this.txtXml.Location = new System.Drawing.Point(336, 127);
            this.txtXml.Multiline = true;
            this.txtXml.Name = "txtXml";
            this.txtXml.ReadOnly = true;
            this.txtXml.ScrollBars = System.Windows.Forms.ScrollBars.Both;
            this.txtXml.Size = new System.Drawing.Size(55, 38);
            this.txtXml.TabIndex = 1;
            this.txtXml.Visible = false;
            this.txtXml.WordWrap = false;
            // 
            // label1
            // 
            this.label1.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label1.Location = new System.Drawing.Point(12, 9);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(283, 23);
            this.label1.TabIndex = 2;
            this.label1.Text = "Select a windows folder for the import:";
            // 
            // lblXmlFilename
            // 
            this.lblXmlFilename.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.lblXmlFilename.BackColor = System.Drawing.Color.Transparent;
            this.lblXmlFilename.Cursor = System.Windows.Forms.Cursors.Hand;
            this.lblXmlFilename.ForeColor = System.Drawing.SystemColors.HotTrack;
            this.lblXmlFilename.Location = new System.Drawing.Point(12, 221);
            this.lblXmlFilename.Name = "lblXmlFilename";
            this.lblXmlFilename.Size = new System.Drawing.Size(137, 15);
            this.lblXmlFilename.TabIndex = 3;
            this.lblXmlFilename.Text = "View XML Report";
            this.lblXmlFilename.Click += new System.EventHandler(this.lblXmlFilename_Click);
            // 
            // btnClose
            // 
            this.btnClose.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnClose.BackColor = System.Drawing.Color.Gold;
            this.btnClose.Location = new System.Drawing.Point(326, 216);
            this.btnClose.Name = "btnClose";
            this.btnClose.Size = new System.Drawing.Size(104, 23);
            this.btnClose.TabIndex = 4;
            this.btnClose.Text = "Close";
            this.btnClose.UseVisualStyleBackColor = false;
            this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
            // 
            // lblProcessedInformation
            // 
            this.lblProcessedInformation.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.lblProcessedInformation.BackColor = System.Drawing.Color.PaleGoldenrod;
            this.lblProcessedInformation.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.lblProcessedInformation.Location = new System.Drawing.Point(15, 89);
            this.lblProcessedInformation.Name = "lblProcessedInformation";
            this.lblProcessedInformation.Size = new System.Drawing.Size(415, 115);
            this.lblProcessedInformation.TabIndex = 5;
            // 
            // button_IE
            // 
            this.button_IE.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.button_IE.BackColor = System.Drawing.Color.Gold;
            this.button_IE.Location = new System.Drawing.Point(326, 44);
            this.button_IE.Name = "button_IE";
            this.button_IE.Size = new System.Drawing.Size(104, 23);
            this.button_IE.TabIndex = 6;
            this.button_IE.Text = "IE Favorites";
            this.button_IE.UseVisualStyleBackColor = false;
            this.button_IE.Click += new System.EventHandler(this.button_IE_Click);
            // 
            // radioButton_folderonly
            // 
            this.radioButton_folderonly.AutoSize = true;
            this.radioButton_folderonly.Location = new System.Drawing.Point(43, 35);
            this.radioButton_folderonly.Name = "radioButton_folderonly";
            this.radioButton_folderonly.Size = new System.Drawing.Size(237, 17);
            this.radioButton_folderonly.TabIndex = 8;
            this.radioButton_folderonly.TabStop = true;
            this.radioButton_folderonly.Text = "Import the folder and its sub-folders (not files).";
            this.radioButton_folderonly.UseVisualStyleBackColor = true;
            // 
            // radioButton_All
            // 
            this.radioButton_All.AutoSize = true;
            this.radioButton_All.Location = new System.Drawing.Point(43, 58);
            this.radioButton_All.Name = "radioButton_All";
            this.radioButton_All.Size = new System.Drawing.Size(226, 17);
            this.radioButton_All.TabIndex = 9;
            this.radioButton_All.TabStop = true;
            this.radioButton_All.Text = "Import the folder, its sub-folders and all files";
            this.radioButton_All.UseVisualStyleBackColor = true;
            // 
            // fmMain
            // 
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            this.BackColor = System.Drawing.Color.Khaki;
            this.ClientSize = new System.Drawing.Size(452, 245);
            this.Controls.Add(this.radioButton_All);
            this.Controls.Add(this.radioButton_folderonly);
            this.Controls.Add(this.button_IE);
            this.Controls.Add(this.lblProcessedInformation);
            this.Controls.Add(this.btnClose);
            this.Controls.Add(this.lblXmlFilename);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.txtXml);
            this.Controls.Add(this.btnChooseFolder);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "fmMain";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "RALVAVAN Windows Import Tool";
            this.ResumeLayout(false);
            this.PerformLayout();

        }
				#endregion

		/// <summary>
		/// The main entry point for the application.
		/// </summary>
		[STAThread]
        static void Main(string[] args)
        {
            fmMain oControl = new fmMain();
            
            // Only the first argument is read. "login=" is matched case-insensitively and
            // everything after its 6 characters becomes the account, e.g. "/login=abc" gives
            // "abc".
            if (args.Length > 0)
            {
                int i = args[0].ToLower().IndexOf("login=");
                if (i > -1 && (i < (args[0].Length)))
                {
                    RALVAVAN_Account = args[0].Substring(i + 6);
                }
                else
                {
                    RALVAVAN_Account = "";
                }
                // IsPathRooted can throw on a malformed argument. The catch leaves no folder
                // preselected.
                try
                {
                    // The whole argument is used as the starting folder only when it is an
                    // absolute path to an existing directory.
                    if (Path.IsPathRooted(args[0]) && Directory.Exists(args[0]))
                    {
                        userSelectedFolder= args[0];
                    }
                }
                catch
                {

                }
            }

            string mutexName = "4B7B6363-0E57-4d5d-9B84-1328D74A7AB6";  // a name using GUID
            bool firstTime;
            // Every copy uses this fixed name. A second copy waits up to one second for the mutex
            // before showing the "already running" message.
            Mutex m = new Mutex(true, mutexName, out firstTime);
            try
            {
                if (m.WaitOne(1000, false) && NamedMutexLock.Take(mutexName))
                {
                    Application.Run(oControl);
                }
                else
                {
                    MessageBox.Show(Path.GetFileName(Application.ExecutablePath) + " (Windows files import) is already running.\nEnd this processes in \"Windows Task Manager\" if you do not find the application icon in the Windows task bar.");
                }
            }
            catch
            {
            }
            GC.KeepAlive(m);
        }
		/// <summary>
		/// This method responds to the Click event on the Choose Folder button.
		/// This method opens the FolderBrowserDialog to allow the user to see a
		/// folder hierarchy and select a folder.  If the dialog returns an OK result
		/// a background scan of the selected folder is started.
		/// </summary>
		private void btnChooseFolder_Click( object sender, System.EventArgs e )
		{
            if (m_WorkerThread != null && m_WorkerThread.IsAlive)
            {
                DialogResult result = MessageBox.Show("Need to wait for the previous request to complete. Do you want to stop processing the previous request now?", "New Request?",
                                                      MessageBoxButtons.YesNo);
                if (result == DialogResult.Yes)
                {
                    stopWorkerThread();
                }
                return;
            }

            // Reuse skips both the folder dialog and the scan, and uploads the existing report
            // file directly.
            if (File.Exists(xmlFilename) && userSelectedFolder != "")
            {
                DialogResult result = MessageBox.Show("Do you want to reuse your last scan data for folder \"" + userSelectedFolder + "\".", 
                                                      "Rescan or not",
                                                      MessageBoxButtons.YesNo);
                if (result == DialogResult.Yes)
                {
                    // The account dialog opens only when the account or the engine is missing.
                    // Cancelling it abandons the request.
                    if (RALVAVAN_Account == null || RALVAVAN_Account=="" ||
                        RALVAVAN_Engine == null || RALVAVAN_Engine=="")
                    {
                        AccountName tempDlg = new AccountName();
                        tempDlg.ShowDialog(this);
                        if (!tempDlg.cancel)
                        {
                            RALVAVAN_Account = tempDlg.UserEnter_accountName;
                            RALVAVAN_Engine = tempDlg.UserEnter_EngineType;
                        }
                        else
                        {
                            return;
                        } 
                    }
                    // The dialog can return empty values, so both are checked again.
                    if (RALVAVAN_Engine == null || RALVAVAN_Engine=="")
                    {
                        MessageBox.Show("Need to select a database engine type.");
                        return;
                    }
                    if (RALVAVAN_Account == null || RALVAVAN_Account=="")
                    {
                        MessageBox.Show("Need to select an account name.");
                        return;
                    }
                    UploadThreadStart(xmlFilename, RALVAVAN_Engine, RALVAVAN_Account);
                    return;
                }
            }

			if (userSelectedFolder != null && userSelectedFolder != "")
			{
				folderBrowserDlg.SelectedPath = userSelectedFolder;
			}
			if (folderBrowserDlg.ShowDialog() == DialogResult.OK)
			{
				lblProcessedInformation.Text = "";
				txtXml.Clear();
                userSelectedFolder = folderBrowserDlg.SelectedPath;

                // Reports go under the user's local application data folder. Extract returns the
                // file name written there.
                pathToXML = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\RALVAVAN";
                TotalFolders = 0;
                TotalFiles = 0;

                // Both events are reset before starting, otherwise a stop left over from the
                // previous job would end the new one at once.
                m_EventStopThread.Reset();
                m_EventThreadStopped.Reset();
                m_WorkerThread = new System.Threading.Thread(this.WorkerThreadFunction);
                m_WorkerThread.Name = "Window Folder Scan";
                m_WorkerThread.Start();

			}	
		}

        private void btnClose_Click(object sender, EventArgs e)
        {
            Application.Exit();
        }

        private void lblXmlFilename_Click(object sender, EventArgs e)
        {
            if (xmlFilename == "")
            {
                MessageBox.Show("No Report is available at this point.");
                return;
            }
            try
            {
                // Notepad is located through SystemRoot so the call does not depend on PATH.
                string sysdir = Environment.GetEnvironmentVariable("SystemRoot");
                System.Diagnostics.Process.Start(sysdir + "\\system32\\notepad.exe", xmlFilename);
            }
            catch
            {
                System.Diagnostics.Process.Start("explorer.exe", xmlFilename);
            }
        }

        private void button_IE_Click(object sender, EventArgs e)
        {

            if (m_WorkerThread != null && m_WorkerThread.IsAlive)
            {
                DialogResult result = MessageBox.Show("Need to wait for the previous request to complete. Do you want to stop processing the previous request now?", "New Request?",
                                                      MessageBoxButtons.YesNo);
                if (result == DialogResult.Yes)
                {
                    stopWorkerThread();
                }
                return;
            }

            // Favourites are always scanned with files. When the mode was folder-only, this change
            // fires the CheckedChanged handlers, which clear xmlFilename, so reuse is offered only
            // if the last scan already included files.
            radioButton_folderonly.Checked = false;
            radioButton_All.Checked = true;
            // The earlier scan counts as a favourites scan when its path contains "favorites" in
            // any letter case.
            if (File.Exists(xmlFilename)
                && userSelectedFolder.ToLower().IndexOf("favorites") > -1 && userSelectedFolder != "")
            {
                DialogResult result = MessageBox.Show("Do you want to reuse your last scan data for folder \"" + userSelectedFolder + "\".",
                                                      "Rescan or not",
                                                      MessageBoxButtons.YesNo);
                if (result == DialogResult.Yes)
                {
                    if (RALVAVAN_Account == null || RALVAVAN_Account == ""
                        || RALVAVAN_Engine == null || RALVAVAN_Engine == "")
                    {
                        AccountName tempDlg = new AccountName();
                        tempDlg.ShowDialog(this);
                        if (!tempDlg.cancel)
                        {
                            RALVAVAN_Account = tempDlg.UserEnter_accountName;
                            RALVAVAN_Engine = tempDlg.UserEnter_EngineType;
                            UploadThreadStart(xmlFilename, RALVAVAN_Engine, RALVAVAN_Account);
                        }
                    }
                    else
                    {
                        UploadThreadStart(xmlFilename, RALVAVAN_Engine, RALVAVAN_Account);
                    }
                    return;
                }
            }

            string path = Environment.GetFolderPath(Environment.SpecialFolder.Favorites);
            if (!Directory.Exists(path))
            {
                MessageBox.Show("Unable to access your favorite folder at \""+path+"\".");
                return;
            }
            lblProcessedInformation.Text = "";
            txtXml.Clear();
            userSelectedFolder= path;

            // Same report folder as a folder scan.
            pathToXML = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
            pathToXML = pathToXML + "\\RALVAVAN";

            m_EventStopThread.Reset();
            m_EventThreadStopped.Reset();
            m_WorkerThread = new System.Threading.Thread(this.WorkerThreadFunction);
            m_WorkerThread.Name = "Window Folder Scan";
            m_WorkerThread.Start();
        }

        private void UploadThreadStart(string xmlfile, string engineType, string account)
        {
            try
            {
                if (account == null || account == "" ||
                    engineType == null || engineType == "")
                {
                    AccountName tempDlg = new AccountName();
                    tempDlg.ShowDialog(this);
                    if (!tempDlg.cancel)
                    {
                        account = tempDlg.UserEnter_accountName;
                        engineType = tempDlg.UserEnter_EngineType;

                        tempDlg.Close();
                    }
                    else
                    {
                        return;
                    }
                }
                // Creating Upload rebinds UploadToRalvavan's static stop events to this form's
                // pair, so it must come before the thread starts.
                Upload oUpd = new Upload(xmlfile, engineType, account, this.m_EventStopThread, this.m_EventThreadStopped);
                // The folder-only mode is read from the radio buttons when the upload starts, not
                // taken from the mode of the scan.
                oUpd.FolderOnly(radioButton_folderonly.Checked);
                m_EventStopThread.Reset();
                m_EventThreadStopped.Reset();
                m_WorkerThread = new System.Threading.Thread(oUpd.Run);
                m_WorkerThread.Name = "Uploading RALVAVAN Database";
                m_WorkerThread.Start();
            }
            catch
            {

            }
        }

        /// <summary>
        /// Runs on the scan thread. The completion handler takes the report path from
        /// args.XMLFilename rather than from this field.
        /// </summary>
        private void WorkerThreadFunction()
        {
            isInterrupted = false;
            try
            {
                FileExtractor.FileExtractor extractor2 = new FileExtractor.FileExtractor();
                // This is a static setting read by the extractor, so it must be set before Extract
                // starts.
                FileExtractor.FileExtractor.ExtractFoldersOnly = this.radioButton_folderonly.Checked;
                extractor2.ExtractCompleted += new FileExtractor.FileExtractor.ExtractCompletedEventHandler(extractor2_ExtractCompleted);
                extractor2.Extracting += new FileExtractor.FileExtractor.ExtractProcessingEventHandler(extractor2_Extracting);
                xmlFilename = extractor2.Extract(userSelectedFolder, pathToXML);
            }
            catch (Exception ex)
            {
                xmlFilename = "";
                MessageBox.Show("An error has occurred during the folder scan. Error: " + ex.Message);
            }
        }

        void extractor2_Extracting(object sender, FileExtractor.FileExtractorProcessingEventArgs args)
        {
            if (this.InvokeRequired)
            {
                UISafeCallback2 d = new UISafeCallback2(extractor2_Extracting);
                // The handler ignores sender, so the form is passed in its place.
                this.Invoke(d, new object[] { this, args });
                return;
            }
            lblProcessedInformation.Text = string.Format("{0} files and {1} folders are found in the \"folder:\n\n  \"{2}\".", 
                                                        args.FilesProcessed, 
                                                        args.FoldersProcessed,
                                                        userSelectedFolder);
	        Refresh();
        }
       
        /// <summary>
        /// Invoke is synchronous, so the scan thread waits here while the prompt is open and the
        /// upload is being started.
        /// </summary>
        void extractor2_ExtractCompleted(object sender, FileExtractor.FileExtractorEventArgs args)
        {
            if (this.InvokeRequired)
            {
                UISafeCallback2c d = new UISafeCallback2c(extractor2_ExtractCompleted);
                this.Invoke(d, new object[] { sender, args });
                return;
            }
            // Kept so upload progress can show "n of TotalFolders".
            TotalFolders = args.FoldersProcessed;
            TotalFiles = args.FilesProcessed;

            string tAccountName = "";
            if (fmMain.RALVAVAN_Account != null)
            {
                tAccountName = fmMain.RALVAVAN_Account;
            }
            // e.g. "Complete the folders scan inside "C:\Docs". Continue to upload to RALVAVAN
            // database, account: abc?" The account part appears only when an account is set.
            string msg = "the folders scan inside \"" + userSelectedFolder + "\". Continue to upload to RALVAVAN database" + ((tAccountName != "") ? ", account: " + tAccountName : "") + "?";
            if (isInterrupted)
            {
                msg = "Interrupted!!! Not complete " + msg;
            }
            else
            {
                msg = "Complete " + msg;
            }
            DialogResult result = MessageBox.Show(msg, "Upload RALVAVAN Database", MessageBoxButtons.YesNo);
            // Answering No, or getting no report path, ends here. The report file stays on disk
            // for a later reuse prompt.
            if (result == DialogResult.Yes && args.XMLFilename != null && args.XMLFilename.Length > 0)
            {
                if (RALVAVAN_Account == null || RALVAVAN_Account == "" ||
                    RALVAVAN_Engine == null || RALVAVAN_Engine == "")
                {
                    AccountName tempDlg = new AccountName();
                    tempDlg.ShowDialog(this);
                    if (!tempDlg.cancel)
                    {
                        RALVAVAN_Account = tempDlg.UserEnter_accountName;
                        RALVAVAN_Engine = tempDlg.UserEnter_EngineType;
                    }
                    else
                    {
                        return;
                    }
                    // The dialog can be accepted with empty values, so both values are checked
                    // again.
                    if (RALVAVAN_Engine == null || RALVAVAN_Engine == "")
                    {
                        MessageBox.Show("Need to select a database engine type.");
                        return;
                    }
                    if (RALVAVAN_Account == null || RALVAVAN_Account == "")
                    {
                        MessageBox.Show("Need to select an account.");
                        return;
                    }
                }

                UploadThreadStart(args.XMLFilename, RALVAVAN_Engine, RALVAVAN_Account);
            }
        }

        private delegate void UISafeCallback2(object sender, FileExtractorProcessingEventArgs args);

        private delegate void UISafeCallback2b(object sender, EventArgs e);

        private delegate void UISafeCallback2c(object sender, FileExtractorEventArgs args);

        private delegate void UISafeCallback3(int foldercounts, int filecounts, string folderPath);

        private delegate void UISafeCallback4(MagicFolderCreator.UploadToRalvavan.ERROR error);

    }
}
