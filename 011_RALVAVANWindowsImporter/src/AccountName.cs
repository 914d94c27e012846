/*
 * Runs a modal prompt where the user picks a database engine type and then an account of that
 * engine, and hands the choice back through public fields. The constructor fills the engine list
 * from the installed engines. With exactly one engine it hides the engine box and loads that
 * engine's accounts at once; with several it waits for the user; with none it shows a message and
 * calls Application.Exit. Picking an engine refills the account list. Submit checks both choices,
 * trims the account text and closes with OK, while Cancel closes with Cancel, so callers read
 * cancel, UserEnter_EngineType and UserEnter_accountName afterwards.
 */
namespace RALVAVAN.WindowsImporter
{

	using System;
	using System.Windows.Forms;
	using System.ComponentModel;
	using System.Collections;
    using System.Drawing;

	public class AccountName : System.Windows.Forms.Form
	{
		/// <summary>
		/// Set to true by Cancel and by every failed Submit check, and to false by a Submit that
		/// passes.
		/// </summary>
		public bool cancel;
		private System.Windows.Forms.Button button1;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.Button button2;
		private System.ComponentModel.Container components = null;
		private System.Windows.Forms.ComboBox comboBox_engine;
		private System.Windows.Forms.ComboBox comboBox_account;
		/// <summary>
		/// Holds the selected account text cut before its first "(" and trimmed; a Submit with no
		/// account selected leaves any earlier value in place.
		/// </summary>
		public string UserEnter_accountName = "";
		public string UserEnter_EngineType = "";


		public AccountName()
		{
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();

            if (Ralvavan.SQL.Names.InstalledList.Count == 1)
            {
                string engine = Ralvavan.SQL.Names.sqlTypesToString(Ralvavan.SQL.Names.InstalledList[0]);

                comboBox_engine.Items.Add(engine);
                comboBox_engine.SelectedIndex = 0;
                comboBox_engine.Visible = false;
                comboBox_account.Visible = true;
                UserEnter_EngineType = engine;
                // Called by hand because the handlers are attached only at the end of the
                // constructor, so setting SelectedIndex above raises no event; this loads the
                // accounts of the single engine.
                comboBox_engine_SelectedIndexChanged(this, null);
            }
            else if (Ralvavan.SQL.Names.InstalledList.Count > 1)
            {
                string engine;

                foreach (Ralvavan.SQL.sqlTypes a in Ralvavan.SQL.Names.InstalledList)
                {
                    engine = Ralvavan.SQL.Names.sqlTypesToString(a);

                    // Different installed entries can map to the same engine name, and this check
                    // keeps each name in the list once.
                    if (!comboBox_engine.Items.Contains(engine))
                    {
                        comboBox_engine.Items.Add(engine);
                    }
                }

                comboBox_engine.Visible = true;
                // The account box stays hidden until choosing an engine loads its accounts and
                // shows it.
                comboBox_account.Visible = false;
            }
            else
            {
                comboBox_engine.Visible = true;
                comboBox_account.Visible = true;
                MessageBox.Show("Application needs to exit because RALVAVAN Server is not installed locally on this computer");
                Application.Exit();
            }

            // Attached after the setup above so that the constructor's own selection changes run
            // no handler a second time.
            comboBox_engine.SelectedIndexChanged += new System.EventHandler(this.comboBox_engine_SelectedIndexChanged);
            comboBox_account.SelectedIndexChanged += new System.EventHandler(this.comboBox_account_SelectedIndexChanged);
		}

        private void comboBox_account_SelectedIndexChanged(object sender, EventArgs e)
        {

        }

        private void comboBox_engine_SelectedIndexChanged(object sender, EventArgs e)
        {
            ArrayList accountList = null;


            if (comboBox_engine.SelectedItem == null || comboBox_engine.SelectedItem.ToString() == "")
            {
                return;
            }

            UserEnter_EngineType = comboBox_engine.SelectedItem.ToString();
            accountList = MagicFolder_2in1.MagicFolder_2in1.getAccountList(UserEnter_EngineType);
            // Cleared first so that switching engines never mixes two account lists; on a null or
            // empty result the list stays empty and only a message is shown.
            comboBox_account.Items.Clear();
            if (accountList != null)
            {
                if (accountList.Count > 0)
                {
                    foreach (string s in accountList)
                    {
                        comboBox_account.Items.Add(s);
                    }

                    comboBox_account.Visible = true;
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show("No accounts is found in database engine type '" + comboBox_engine.SelectedItem + "'.");
                }
            }
            else
            {
                System.Windows.Forms.MessageBox.Show("No accounts is found in database engine type '" + comboBox_engine.SelectedItem + "'.");
            }
        }

        /// <summary>
        /// Validates in order (engine, then account); each failure shows a message, sets cancel and
        /// returns with the dialog still open.
        /// </summary>
        private void button1_Click(object sender, System.EventArgs e)
        {
            int positionOfOpenParenthesis;

            this.Visible = true;

            if (comboBox_engine.SelectedItem == null)
            {
                UserEnter_EngineType = "";
                System.Windows.Forms.MessageBox.Show("You need to select a database engine type.");
                cancel = true;
                return;
            }

            if (comboBox_engine.SelectedItem.ToString() == "")
            {
                UserEnter_EngineType = "";
                System.Windows.Forms.MessageBox.Show("You need to select a database engine type.");
                cancel = true;
                return;
            }

            UserEnter_EngineType = comboBox_engine.SelectedItem.ToString();
            // Reset here and set back to true by the account checks below if they fail.
            cancel = false;

            // Unlike the empty-text case below, this path does not clear UserEnter_accountName.
            if (comboBox_account.SelectedItem == null)
            {
                System.Windows.Forms.MessageBox.Show("You need to select an account.");
                cancel = true;
                return;
            }

            if (comboBox_account.SelectedItem.ToString() == "")
            {
                UserEnter_accountName = "";
                System.Windows.Forms.MessageBox.Show("You need to select an account.");
                cancel = true;
                return;
            }

            // For "alice (admin)" the index is 6, so Substring(0, 6) gives "alice " and TrimEnd
            // gives "alice"; without a "(" the whole text is used.
            positionOfOpenParenthesis = comboBox_account.SelectedItem.ToString().IndexOf("(");
            
            if(positionOfOpenParenthesis < 0)
            {
                positionOfOpenParenthesis = comboBox_account.SelectedItem.ToString().Length;    
            }


            UserEnter_accountName = comboBox_account.SelectedItem.ToString().Substring(0, positionOfOpenParenthesis).TrimEnd();
            this.Visible = false;
            cancel = false;
            // Under Mono a modal dialog ended only by hiding it leaves the other windows without input.
            this.DialogResult = DialogResult.OK;
        }

		/// <summary>
		/// Closes with DialogResult.Cancel and leaves the stored engine and account values as they
		/// were.
		/// </summary>
		private void button2_Click(object sender, System.EventArgs e)
		{
			this.Visible = false;
			cancel = true;
			this.DialogResult = DialogResult.Cancel;
		}

		/// <summary>
		/// The designer container is released only on an explicit dispose, not during finalization.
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
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.button1 = new System.Windows.Forms.Button();
			this.label2 = new System.Windows.Forms.Label();
			this.button2 = new System.Windows.Forms.Button();
			this.comboBox_engine = new System.Windows.Forms.ComboBox();
			this.comboBox_account = new System.Windows.Forms.ComboBox();
			this.SuspendLayout();
			// 
			// button1
			// 
			this.button1.BackColor = System.Drawing.Color.Gold;
			this.button1.Location = new System.Drawing.Point(264, 61);
			this.button1.Name = "button1";
			this.button1.Size = new System.Drawing.Size(75, 23);
			this.button1.TabIndex = 2;
			this.button1.Text = "Submit";
			this.button1.UseVisualStyleBackColor = false;
			this.button1.Click += new System.EventHandler(this.button1_Click);
			// 
			// label2
			// 
			this.label2.AutoSize = true;
			this.label2.Location = new System.Drawing.Point(12, 26);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(341, 13);
			this.label2.TabIndex = 3;
			this.label2.Text = "Enter your RALVAVAN Account Name (same as in RALVAVAN Login): ";
			// 
			// button2
			// 
			this.button2.BackColor = System.Drawing.Color.Gold;
			this.button2.Location = new System.Drawing.Point(264, 91);
			this.button2.Name = "button2";
			this.button2.Size = new System.Drawing.Size(75, 23);
			this.button2.TabIndex = 4;
			this.button2.Text = "Cancel";
			this.button2.UseVisualStyleBackColor = false;
			this.button2.Click += new System.EventHandler(this.button2_Click);
			// 
			// comboBox_engine
			// 
			this.comboBox_engine.FormattingEnabled = true;
			this.comboBox_engine.Location = new System.Drawing.Point(12, 61);
			this.comboBox_engine.Name = "comboBox_engine";
			this.comboBox_engine.Size = new System.Drawing.Size(155, 21);
			this.comboBox_engine.TabIndex = 5;
			this.comboBox_engine.Text = "[select a database engine]";
			this.comboBox_engine.Visible = false;
			// 
			// comboBox_account
			// 
			this.comboBox_account.FormattingEnabled = true;
			this.comboBox_account.Location = new System.Drawing.Point(12, 93);
			this.comboBox_account.Name = "comboBox_account";
			this.comboBox_account.Size = new System.Drawing.Size(234, 21);
			this.comboBox_account.TabIndex = 6;
			this.comboBox_account.Text = "[select an account]";
			// 
			// AccountName
			// 
			this.AcceptButton = this.button1;
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.Khaki;
			this.ClientSize = new System.Drawing.Size(370, 132);
			this.Controls.Add(this.comboBox_account);
			this.Controls.Add(this.comboBox_engine);
			this.Controls.Add(this.button2);
			this.Controls.Add(this.label2);
			this.Controls.Add(this.button1);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Name = "AccountName";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "RALVAVAN Account Name  Prompt";
			this.TopMost = true;
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion
	}
}
