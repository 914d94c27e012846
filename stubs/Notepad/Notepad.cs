// Stands in for Windows' Notepad.exe: shows the text file named on its command line in a read-only
// window and ends when that window is closed. As Notepad does, the whole command line is the file
// name, so a path with spaces needs no quotes.
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace Notepad
{
    public static class Program
    {
        [STAThread]
        public static void Main(string[] args)
        {
            string file = string.Join(" ", args).Trim('"');
            string text;
            try { text = file == "" ? "" : File.ReadAllText(file); }
            catch (Exception e) { text = "Cannot open " + file + ": " + e.Message; }
            Form form = new Form();
            form.Text = (file == "" ? "Untitled" : Path.GetFileName(file)) + " - Notepad";
            form.Size = new Size(640, 480);
            TextBox box = new TextBox();
            box.Multiline = true;
            box.ReadOnly = true;
            box.ScrollBars = ScrollBars.Both;
            box.WordWrap = false;
            box.Dock = DockStyle.Fill;
            box.Font = new Font(FontFamily.GenericMonospace, 9);
            box.Text = text.Replace("\r\n", "\n").Replace("\n", Environment.NewLine);
            form.Controls.Add(box);
            form.Shown += delegate { box.Select(0, 0); };
            Application.Run(form);
        }
    }
}
