/*
 * Registers the application with a local web server through CassiniRegister, or unregisters it
 * when the first argument is "unregister". When the server exists, an optional directory argument
 * first sets the root and calls register. Then register_all runs and, after a one-second pause,
 * the web services configuration is updated. Without the server, the server location falls back to
 * a localhost URL. A failure starts a loop that offers to restart the server and retries
 * register_all.
 */
using System;

namespace CassiniConfiguration
{
	public class RegisterCassiniExe
	{
		/// <summary>
		/// The Windows Forms message boxes below are shown on this thread.
		/// </summary>
		[STAThread]
		static void Main(string[] args)
		{
            bool cassini_existed = CassiniRegister.Cassini_exist();

            Microsoft.Win32.RegistryKey pcsecretary_registry;

            // Starts true, so the retry loop is entered only after an exception or a failed
            // registration check.
            bool registration_ok = true;

            try
            {

                if (cassini_existed)
                {


                    string dir = "";
                    // Only the first argument is read. A rooted path counts only if the directory
                    // exists, so "C:\missing" leaves dir empty and skips register.
                    if (args.Length > 0)
                    {
                        if (System.IO.Path.IsPathRooted(args[0]))
                        {
                            if (System.IO.Directory.Exists(args[0]))
                                dir = args[0];
                        }
                        else
                        {
                            // ToLower makes the match case-insensitive. This branch returns early,
                            // skipping register_all and the retry loop.
                            if (args[0].ToLower() == "unregister")
                            {
                                // do the unregistration
                                CassiniRegister.unregister();
                                pcsecretary_registry = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(
                                    @"Software\Ralvavan\PCSecretary", true);

                                pcsecretary_registry.SetValue("ServerLocation", "http://albums.example/admin/");
                                return;
                            }
                        }
                    }
                    if (dir != "")
                    {
                        // args[0] equals dir here, since dir is only ever set from it.
                        CassiniRegister.setRalvavanRoot_Registration(args[0]);
                        CassiniRegister.register();
                    }

                    CassiniRegister.register_all();


                    System.Threading.Thread.Sleep(1000);
                    CassiniRegister.update_RALVAVANWebServices_Config();

                }
                else
                {
                    // reach here only when Cassini doesn't exist, so use the default server: http://localhost/admin/
                    Ralvavan.Config.Registry.serverLocation = "http://localhost/admin/";
                }
            }
            catch
            {
                registration_ok = false;
            }

            // checkCassiniRegistration is called again on each pass. Once registration_ok is reset
            // below, that check alone keeps the loop going.
            while (!registration_ok || !CassiniRegister.checkCassiniRegistration()) {

                System.Windows.Forms.DialogResult result = System.Windows.Forms.MessageBox.Show("Attention: \n" +
                    "RALVAVAN Server needs to register in Ultidev Cassini Server. But the Cassini Server is not function" +
                    " properly so it needs to restart. \n\n" +
                    "Should we restart the Cassini Server and try again? Reboot your computer if you see this message again. Error#RegisterCasini#0805310620", 
                    "Reboot Ulitdev Server",
                    System.Windows.Forms.MessageBoxButtons.YesNo);

                // Any answer other than Yes leaves the loop and ends Main without retrying.
                if (result != System.Windows.Forms.DialogResult.Yes) break;

                System.Diagnostics.Process.Start(
                    Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) +
                    @"\UltiDev\Cassini Web Server for ASP.NET 2.0\RestartCassiniService.bat");

                System.Windows.Forms.MessageBox.Show("It will take 15 seconds to process. Please wait...");


                // Waits the fifteen seconds announced above before registering again.
                System.Threading.Thread.Sleep(15000);

                CassiniRegister.register_all();
                registration_ok = true;
            }
            
        }
	}


}
