using System;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Net;
using System.Text;
using System.Web;
using System.Windows.Forms;
using Microsoft.Win32;

namespace CherryTomato_Server
{
	/// <summary>
	/// The licence form. The evaluation runs EvaluationDays days from the first start, which is
	/// stored the first time the form is made (HKCU\Software\Ralvavan\PCSecretary\License, FirstStart).
	/// A licence is valid only after the licence server has accepted an activation sent from this
	/// form (name and key as the user enters them); nothing else makes it valid. While the timer
	/// runs, an expired evaluation brings the form back every minute.
	/// </summary>
	public class MainForm : System.Windows.Forms.Form
	{
		public const int EvaluationDays = 30;
		public const string LicenseKey = @"Software\Ralvavan\PCSecretary\License";
		public const string ActivationUrl = "http://127.0.0.1:10129/activate";

		public delegate void ValidLicenseEventHandler(bool granted);
		public event ValidLicenseEventHandler validLicenseEvent;

		public System.Windows.Forms.Timer timer;
		private Label label_status;
		private Label label_answer;
		private TextBox textBox_name;
		private TextBox textBox_key;
		private Button button_activate;
		private string grantee = null;

		public MainForm()
		{
			Text = "RALVAVAN Licence";
			FormBorderStyle = FormBorderStyle.FixedDialog;
			MaximizeBox = false;
			StartPosition = FormStartPosition.CenterScreen;
			ClientSize = new Size(380, 200);
			label_status = new Label();
			label_status.SetBounds(12, 10, 356, 36);
			Label label_name = new Label();
			label_name.Text = "Licensed to:";
			label_name.SetBounds(12, 54, 90, 20);
			textBox_name = new TextBox();
			textBox_name.SetBounds(104, 52, 264, 20);
			Label label_key = new Label();
			label_key.Text = "Licence key:";
			label_key.SetBounds(12, 82, 90, 20);
			textBox_key = new TextBox();
			textBox_key.SetBounds(104, 80, 264, 20);
			button_activate = new Button();
			button_activate.Text = "Activate";
			button_activate.SetBounds(104, 110, 100, 24);
			button_activate.Click += new EventHandler(button_activate_Click);
			label_answer = new Label();
			label_answer.SetBounds(12, 142, 356, 50);
			Controls.AddRange(new Control[] { label_status, label_name, textBox_name, label_key, textBox_key, button_activate, label_answer });
			timer = new System.Windows.Forms.Timer();
			timer.Interval = 60000;
			timer.Tick += new EventHandler(timer_Tick);
			timer.Enabled = true;
			FormClosing += new FormClosingEventHandler(MainForm_FormClosing);

			firstStart();
			showStatus();
		}

		public bool isValidLicense()
		{
			return grantee != null;
		}

		/// <summary>
		/// Days left of the evaluation, counted from the stored first start; below 0 it has expired.
		/// A first start that can't be read, or that lies in the future, counts as expired.
		/// </summary>
		public int evaluationDaysLeft()
		{
			DateTime first = firstStart();
			int used = (DateTime.Now.Date - first.Date).Days;
			if (used < 0) return -1;
			return EvaluationDays - used;
		}

		public string grantedTo()
		{
			return isValidLicense() ? grantee : "[Evaluation]";
		}

		/// <summary>
		/// Sends the activation to the licence server and returns its answer. Only an answer
		/// "ACCEPTED &lt;licensee&gt;" makes the licence valid; a refusal or a failed call leaves it as it is.
		/// </summary>
		public string activate(string name, string key)
		{
			string answer;
			try
			{
				HttpWebRequest request = (HttpWebRequest)WebRequest.Create(ActivationUrl);
				request.Method = "POST";
				request.Timeout = 15000;
				request.ContentType = "application/x-www-form-urlencoded";
				byte[] body = Encoding.UTF8.GetBytes("name=" + HttpUtility.UrlEncode(name) + "&key=" + HttpUtility.UrlEncode(key)
					+ "&firstStart=" + HttpUtility.UrlEncode(firstStart().ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)));
				using (Stream s = request.GetRequestStream()) s.Write(body, 0, body.Length);
				using (WebResponse response = request.GetResponse())
				using (StreamReader r = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
					answer = r.ReadLine() ?? "";
			}
			catch (Exception ex)
			{
				answer = "The licence server could not be reached: " + ex.Message;
			}
			if (answer.StartsWith("ACCEPTED ") && answer.Trim().Length > "ACCEPTED".Length)
			{
				grantee = answer.Substring("ACCEPTED ".Length).Trim();
				showStatus();
				if (validLicenseEvent != null) validLicenseEvent(true);
			}
			return answer;
		}

		/// <summary>
		/// The stored first start; stored now when there is none yet. DateTime.MaxValue when the
		/// stored value can't be read, so that the evaluation counts as expired.
		/// </summary>
		private static DateTime firstStart()
		{
			using (RegistryKey key = Registry.CurrentUser.CreateSubKey(LicenseKey))
			{
				object stored = key.GetValue("FirstStart");
				if (stored == null)
				{
					key.SetValue("FirstStart", DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture));
					return DateTime.Now.Date;
				}
				DateTime first;
				if (DateTime.TryParseExact(stored.ToString(), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out first))
					return first;
				return DateTime.MaxValue;
			}
		}

		private void showStatus()
		{
			if (isValidLicense())
				label_status.Text = "Licensed to " + grantee + ".";
			else if (evaluationDaysLeft() < 0)
				label_status.Text = "The " + EvaluationDays + "-day evaluation has expired. Enter your licence to activate RALVAVAN.";
			else
				label_status.Text = "Evaluation: " + evaluationDaysLeft() + " of " + EvaluationDays + " days left.";
		}

		private void button_activate_Click(object sender, EventArgs e)
		{
			label_answer.Text = "Asking the licence server...";
			label_answer.Refresh();
			label_answer.Text = activate(textBox_name.Text.Trim(), textBox_key.Text.Trim());
		}

		private void timer_Tick(object sender, EventArgs e)
		{
			showStatus();
			if (!isValidLicense() && evaluationDaysLeft() < 0)
			{
				Visible = true;
				Activate();
			}
		}

		/// <summary>Closing by the user hides the form; the tray menu shows it again.</summary>
		private void MainForm_FormClosing(object sender, FormClosingEventArgs e)
		{
			if (e.CloseReason == CloseReason.UserClosing)
			{
				e.Cancel = true;
				Visible = false;
			}
		}
	}
}
