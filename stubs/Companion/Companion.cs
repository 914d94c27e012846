// Stand-in for the companion programs that the tray program (013) starts by file name and are not in
// this repository: ralvavannote.exe (the RALVAVAN Notebook) and LocalRalvavanAccounts.exe (the local
// account manager); and for Windows Explorer (explorer.exe), which File Sync (010), the importer (011)
// and PSImport (003, as Explorer.exe) start with the path to open ("/select,<path>": that item in its
// folder). It starts, shows in a window which program it stands in for and what it was given (arguments,
// working folder), and ends when that window is closed or when 013 ends it by name.
using System;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;

namespace Companion
{
    public static class Program
    {
        [STAThread]
        public static void Main(string[] args)
        {
            string name = Path.GetFileNameWithoutExtension(Process.GetCurrentProcess().MainModule.FileName);
            Form f = new Form();
            f.Text = name + " (stand-in)";
            f.ClientSize = new System.Drawing.Size(420, 120);
            Label l = new Label();
            l.Dock = DockStyle.Fill;
            l.Text = "Stand-in for " + name + ".exe\nArguments: " + string.Join(" ", args)
                + "\nWorking folder: " + Environment.CurrentDirectory + "\nProcess id: " + Process.GetCurrentProcess().Id;
            f.Controls.Add(l);
            Console.WriteLine(l.Text.Replace("\n", "; "));
            Application.Run(f);
        }
    }
}
