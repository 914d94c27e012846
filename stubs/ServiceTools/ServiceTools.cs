// Stand-in for two Windows programs that 009_uninst2 starts: "net" (net stop/start <service>) and the
// .NET Framework "InstallUtil.exe" (InstallUtil [/u] <assembly>). The services of this computer are
// kept in a text file, one line per service: Name|State|Path (State running or stopped; Path the
// service's program). The file is $SERVICES_FILE, else ~/.services.
// Run as InstallUtil.exe (a copy under that name) it is InstallUtil; run as "ServiceTools.exe net ..."
// (the "net" script that ci-start.sh puts on PATH) it is net.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace ServiceTools
{
    public static class Program
    {
        static string servicesFile;

        public static int Main(string[] args)
        {
            servicesFile = Environment.GetEnvironmentVariable("SERVICES_FILE");
            if (string.IsNullOrEmpty(servicesFile))
                servicesFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), ".services");
            string me = Path.GetFileNameWithoutExtension(typeof(Program).Assembly.Location).ToLowerInvariant();
            if (me == "installutil")
                return InstallUtil(args);
            if (args.Length > 0 && args[0].ToLowerInvariant() == "net")
                return Net(args.Skip(1).ToArray());
            Console.Error.WriteLine("usage: ServiceTools.exe net stop|start <service>  or run as InstallUtil.exe [/u] <assembly>");
            return 2;
        }

        static List<string[]> Read()
        {
            List<string[]> list = new List<string[]>();
            if (File.Exists(servicesFile))
                foreach (string line in File.ReadAllLines(servicesFile))
                    if (line.Trim().Length > 0)
                        list.Add(line.Split('|'));
            return list;
        }

        static void Write(List<string[]> list)
        {
            File.WriteAllLines(servicesFile, list.Select(s => string.Join("|", s)).ToArray());
        }

        static int Net(string[] args)
        {
            if (args.Length < 2 || (args[0].ToLowerInvariant() != "stop" && args[0].ToLowerInvariant() != "start"))
            {
                Console.WriteLine("The syntax of this command is:\r\n\r\nNET [ START | STOP ] service");
                return 1;
            }
            bool stop = args[0].ToLowerInvariant() == "stop";
            string name = string.Join(" ", args.Skip(1).ToArray());
            List<string[]> list = Read();
            string[] svc = list.FirstOrDefault(s => string.Equals(s[0], name, StringComparison.OrdinalIgnoreCase));
            if (svc == null)
            {
                Console.WriteLine("The service name is invalid.");
                return 2;
            }
            if (stop == (svc[1] == "stopped"))
            {
                Console.WriteLine(stop ? "The " + svc[0] + " service is not started." : "The requested service has already been started.");
                return 2;
            }
            svc[1] = stop ? "stopped" : "running";
            Write(list);
            Console.WriteLine(stop ? "The " + svc[0] + " service is stopping.\r\nThe " + svc[0] + " service was stopped successfully."
                                   : "The " + svc[0] + " service is starting.\r\nThe " + svc[0] + " service was started successfully.");
            return 0;
        }

        // The callers pass Windows paths (C:\dir\PSBSrv.exe); here a backslash is read as the separator.
        static string FullPath(string path)
        {
            return Path.GetFullPath(path.Replace('\\', Path.DirectorySeparatorChar));
        }

        // "/u", "-u", "/LogFile=x"; not "/tmp/dir/PSBSrv.exe".
        static bool IsOption(string a)
        {
            return a.Length > 1 && (a[0] == '/' || a[0] == '-') && a.IndexOfAny(new char[] { '/', '\\' }, 1) < 0;
        }

        static int InstallUtil(string[] args)
        {
            Console.WriteLine("Microsoft (R) .NET Framework Installation utility (stand-in)");
            bool uninstall = args.Any(a => a.ToLowerInvariant() == "/u" || a.ToLowerInvariant() == "/uninstall");
            string assembly = args.FirstOrDefault(a => !IsOption(a));
            if (assembly == null)
            {
                Console.WriteLine("Usage: InstallUtil [/u | /uninstall] [option [...]] assembly");
                return 1;
            }
            string full = FullPath(assembly);
            if (!File.Exists(full))
            {
                Console.WriteLine("Exception occurred while initializing the installation:\r\nSystem.IO.FileNotFoundException: Could not load file or assembly 'file:///" + full + "' or one of its dependencies. The system cannot find the file specified..");
                return 1;
            }
            Console.WriteLine("Running a transacted installation.\r\n\r\nBeginning the " + (uninstall ? "Uninstall" : "Install") + " phase of the installation.");
            List<string[]> list = Read();
            List<string[]> mine = list.Where(s => s.Length > 2 && string.Equals(FullPath(s[2]), full, StringComparison.OrdinalIgnoreCase)).ToList();
            if (!uninstall)
            {
                Console.WriteLine("No installers with the RunInstallerAttribute.Yes attribute could be found in the " + full + " assembly.");
                return 0;
            }
            foreach (string[] svc in mine)
            {
                Console.WriteLine("Removing EventLog source " + svc[0] + ".\r\nService " + svc[0] + " is being removed from the system...");
                if (svc[1] != "stopped")
                {
                    Console.WriteLine("An exception occurred during the uninstallation of the " + full + " assembly: the service " + svc[0] + " is running.");
                    return 1;
                }
                list.Remove(svc);
                Console.WriteLine("Service " + svc[0] + " was successfully removed from the system.");
            }
            Write(list);
            Console.WriteLine("The uninstall has completed.");
            return 0;
        }
    }
}
