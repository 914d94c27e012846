namespace RALVAVAN.Message
{
    using System;
    using System.Drawing;
    using System.Windows.Forms;

    /// <summary>
    /// The "RALVAVAN Message" status window: a small window at the bottom right of the screen that
    /// shows one line of text and, while the caller waits, a progress bar.
    /// </summary>
    public class FlashMessage : Form
    {
        public ProgressBar progressBar1;
        private Label label1;

        public FlashMessage()
        {
            Text = "RALVAVAN Message";
            FormBorderStyle = FormBorderStyle.FixedToolWindow;
            ShowInTaskbar = false;
            TopMost = true;
            StartPosition = FormStartPosition.Manual;
            ClientSize = new Size(320, 64);
            Rectangle area = Screen.PrimaryScreen.WorkingArea;
            Location = new Point(area.Right - Width - 8, area.Bottom - Height - 8);
            label1 = new Label();
            label1.Dock = DockStyle.Fill;
            label1.TextAlign = ContentAlignment.MiddleCenter;
            progressBar1 = new ProgressBar();
            progressBar1.Dock = DockStyle.Bottom;
            progressBar1.Height = 14;
            progressBar1.Visible = false;
            // The callers may run no message loop, so each new value is painted at once.
            progressBar1.Invalidated += delegate { Application.DoEvents(); };
            Controls.Add(label1);
            Controls.Add(progressBar1);
        }

        /// <summary>
        /// Shows text at opacity percent until the next text or until hidden; duration is the time
        /// the caller gives it to be read. The window is painted before this returns, since the caller
        /// may run no message loop.
        /// </summary>
        public void Show(string text, int duration, float opacity)
        {
            label1.Text = text;
            Opacity = opacity / 100;
            Show();
            Refresh();
            Application.DoEvents();
        }
    }
}
