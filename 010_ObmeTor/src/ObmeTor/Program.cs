using System;
using System.Net.Sockets;
using System.Windows.Forms;
using ElvaLio;

namespace ObmeTor
{
    static class Program
    {
        /// <summary>
        /// "Ralvavan File Sync.exe" [noshow|quit]. One instance: when the remoting port is taken the
        /// argument goes to the running one (none: show, noshow: hide, quit: quit) and this start ends.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            string arg = args.Length > 0 ? args[0].ToLower() : "";
            bool running = false;
            try
            {
                using (TcpClient probe = new TcpClient("127.0.0.1", RemotingClass.FileSyncRemotingPort))
                {
                    running = true;
                }
            }
            catch (SocketException)
            {
            }
            if (running)
            {
                string uri = "tcp://localhost:" + RemotingClass.FileSyncRemotingPort + "/" + (arg == "quit" ? "quit" : "showUI");
                FileSyncInterface fileSync = (FileSyncInterface)Activator.GetObject(typeof(FileSyncInterface), uri);
                if (arg == "quit")
                {
                    fileSync.quit();
                }
                else
                {
                    fileSync.showUI(arg != "noshow");
                }
                return;
            }
            if (arg == "quit")
            {
                return;
            }
            Form1 form = new Form1();
            if (arg == "noshow")
            {
                // Load starts the watchers: run it now, on a window that stays hidden until shown.
                IntPtr handle = form.Handle;
                form.Load -= new EventHandler(form.Form1_Load);
                form.Form1_Load(form, EventArgs.Empty);
                form.FormClosed += delegate { Application.ExitThread(); };
                Application.Run();
            }
            else
            {
                Application.Run(form);
            }
        }
    }
}
