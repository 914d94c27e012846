/*
 * Registers, checks and removes the RALVAVAN sites in the UltiDev Cassini web server: the SQL
 * 2000, SQL 2005 and VistaDB sites and a web services site. It also writes their paths and URLs
 * into the web services site's web.config. Registration goes through the inherited Metabase
 * methods, keyed by four fixed GUIDs. Whether a site is registered is judged by asking the Cassini
 * configuration web service for that GUID's URL, where null means not registered. A site is
 * considered only when its folder holds admin\default.aspx (web.config for the web services site),
 * and service failures are handled by running the Cassini restart batch file and polling until the
 * service answers. All fields are static, so roots must be changed through
 * setRalvavanRoot_Registration before register_all, update_RALVAVANWebServices_Config or the
 * checks run.
 */
namespace CassiniConfiguration
{
    using UltiDev.Cassini.Configuration;
    using IOPath = System.IO.Path;
    using System;
    using System.Windows.Forms;
    using System.Xml;
    using System.IO;
    using System.Threading;
    using System.Diagnostics;
    using RALVAVAN.Message;
    using RegisterCassiniServer.UltiDevCassiniWebServices;  //this is for calling webservices to check if application is registered in Cassini server.


    /// <summary>
    /// Cassini registration is easier by calling this class.
    /// </summary>
    /// 

    public class CassiniRegister : Metabase 
    {
        /// <summary>
        /// This instance is shared and created once when the type initializes. UltidevServerReady
        /// still checks it for null before updating the progress bar.
        /// </summary>
        public static FlashMessage flashmessage = new FlashMessage(); 
        


        /// <summary>
        /// metabase is static, so every new instance reloads the shared copy. findApplication
        /// reloads it the same way, since nothing creates an instance.
        /// </summary>
        public CassiniRegister()
        {
           metabase = Metabase.Load();
        } 



        /// <summary>
        /// To avoid running into trouble register the RALVAVAN in the default installation location.  Here we allow
        /// update RALVAVAN server location.
        /// </summary>
        /// <param name="root"></param>
        public static void setRalvavanRoot_Registration(string root)
        {
            // A relative path is rejected before its existence is checked, so a relative folder
            // that exists is still refused. Only ralvavan_root_sql2000 changes; later calls to
            // register(), register_sql2000, update_RALVAVANWebServices_Config and the checks read
            // the new value.
            if (IOPath.IsPathRooted(root))
            {
                if (Directory.Exists(root))
                {
                    ralvavan_root_sql2000 = root;
                }
                else {
                    // Both failure branches leave the previous root in place and report only
                    // through a message box, so a caller cannot tell that the change was rejected.
                    MessageBox.Show("Error: Failed to register RALVAVAN application in Cassini server. \nThe location \"" + root + "\" does not exist. ");
                }

            }
            else
                MessageBox.Show("Error: Failed to register RALVAVAN application in Cassini server. \nThe location \"" + root + "\" is not a valid path for RALVAVAN server.");




        }

        /// <summary>
        /// This function will modify regsitration in order to register
        /// Ralvavan under a version of .NET framework.
        /// </summary>
        public static string DotNet_Framework_version {
            // Both the getter and the setter go through _app, so findApplication or register must
            // have set it first. Only "1.1" and "2.0" change _app and the stored executable path.
            // Any other value leaves both as they were, but the metabase is still saved.
            set {
                switch (value.ToLower())
                {
                    case "1.1":
                        _app.FrameworkVersion = "1.1";
                        casini_exploreLocation = @"\UltiDev\Cassini Web Server for ASP.NET 1.1\UltiDevCassinWebServer.exe";
                        break;
                    case "2.0":
                        casini_exploreLocation = @"\UltiDev\Cassini Web Server for ASP.NET 2.0\UltiDevCassinWebServer2.exe";
                        _app.FrameworkVersion = "2.0";
                        break;
                }
                // Saves the static metabase, which is the copy last loaded by the constructor or
                // by findApplication.
                metabase.Save();

            }
            get { return _app.FrameworkVersion; }
        }


        /// <summary>
        /// Only reports whether the proxy field is non-null. It is created when the type
        /// initializes, so this never contacts the server.
        /// </summary>
        public static bool Cassini_exist()
        {
            if (ultiDevCassini_WebServices == null)
                return (false);
            else
                return (true);
        }




  
        



        /* Define a WEbserver*/
        public static RegisterCassiniServer.UltiDevCassiniWebServices.CassiniConfigurationService ultiDevCassini_WebServices = new RegisterCassiniServer.UltiDevCassiniWebServices.CassiniConfigurationService();

       
        

        /// <summary>
        /// Find particular application in the metabase
        /// </summary>
        /// <returns></returns>
        public static ApplicationEntry findApplication()
        {
                // Reloads on every call, so registrations made since the last load are seen. Only
                // the SQL 2000 GUID is looked up, and the result is cached in _app for
                // ApplicationName, App_isRunning and DotNet_Framework_version.
                metabase = Metabase.Load();
                _app = metabase.FindApplication(_guid_sql2000);
                // Both branches return the same value: the entry, or null when the GUID is not in
                // the metabase.
                if (_app != null)
                    return _app;
                else
                    return null;
        }


        /// <summary>
        /// Register RALVAVAN in Cassini Server and assign a GUID.  Because this is a static GUID we only
        /// able to let the registration code only be called once. Otherwise the Cassini server will crash.
        /// </summary>
        /// <returns></returns>
        public static ApplicationEntry register(Guid guid, string root, string name)
        {
            // The counter advances by two each pass, so i takes 0 and then 2, which gives at most
            // two registration attempts.
            for (int i = 0; i < 3; i++, i++)
                try
                {
                    // On success the entry is stored in _app and returned at once, which ends the
                    // retries.
                    _app = RegisterApplication(
guid,
name,
"Your RALVAVAN Server hosting by Ultidev Casini Web Server",
root,
"",
true);
                    return _app;

                }

                catch (Exception e)
                {
                    // The exception is shown to the user, and the next attempt runs straight away
                    // with no pause or restart.
                    MessageBox.Show("Warning: Encounter error: " + e.Message + " while trying to register RALVAVAN server application in Cassini server.");
                }
            // Reached only when both attempts threw. Callers get null instead of an exception.
            MessageBox.Show("Warning: Failed to register RALVAVAN server application in Cassini server after several tries. Please restart the computer to reboot the Cassini server then try to register again.");
            return null;
        }


        /// <summary>
        /// Same as register_sql2000: the SQL 2000 GUID, root and display name.
        /// </summary>
        public static ApplicationEntry register()
        {
            return (register(_guid_sql2000, ralvavan_root_sql2000,"RALVAVAN Server-sql2000"));
        }
        /// <summary>
        /// Each variant pairs one GUID with its own root and display name, and all of them go
        /// through the two-attempt wrapper above.
        /// </summary>
        public static ApplicationEntry register_sql2000()
        {
            return (register(_guid_sql2000, ralvavan_root_sql2000, "RALVAVAN Server-sql2000"));
        }
        public static ApplicationEntry register_sql2005()
        {
            return (register(_guid_sql2005, ralvavan_root_sql2005, "RALVAVAN Server-sql2005"));
        }
        public static ApplicationEntry register_vistaDB()
        {
            return (register(_guid_vistaDB, ralvavan_root_vistaDB, "RALVAVAN Server-vistaDB"));
        }
        public static ApplicationEntry register_webservices()
        {
            // Unlike the other sites, this calls RegisterApplication directly without the retry
            // wrapper, so an exception reaches the caller; register_all catches it and restarts
            // Cassini. The argument list also differs, with 10123 passed after the name.
            return (RegisterApplication(_guid_webServices,
"Ralvavan WebServices",
10123,"Your RALVAVAN Server hosting by Ultidev Casini Web Server",
ralvavan_webServices,
"",
true));
        }


        /// <summary>
        /// This function links the ralvavan server to webservices so that in the future
        /// we can call webservice to check for availability of the ralvavan server.
        /// </summary>
        public static void update_RALVAVANWebServices_Config()
        {

            // Stays true unless one of the URL lookups throws. The file is saved either way, and
            // false leads to the restart prompt afterwards.
            bool successfully_Done = true;

            XmlDocument xmlDoc_webConfig = new XmlDocument();

            string web_config_file = ralvavan_webServices + @"\web.config";

            // When web.config is missing, nothing is changed and only a message is shown.
            if (File.Exists(web_config_file))
            {
                xmlDoc_webConfig.Load(web_config_file);

                // The method expects a configuration element, and the first one found becomes the
                // parent of the rebuilt appSettings.
                XmlNodeList configuration_xml = xmlDoc_webConfig.GetElementsByTagName("configuration");

                XmlNodeList appsetting_xml = ((XmlElement)configuration_xml[0]).GetElementsByTagName("appSettings");

                // A new appSettings element is built from scratch. Once the old one is removed,
                // any keys it held other than those added here are gone from the saved file.
                XmlElement appSettings_xmlnode = xmlDoc_webConfig.CreateElement("appSettings");

                // Only the first appSettings element found is removed.
                if (appsetting_xml != null && appsetting_xml.Count > 0)
                    configuration_xml[0].RemoveChild(appsetting_xml[0]);

                // HomeDirectory is written only when the App_data folder exists. Otherwise the
                // user is told, and the remaining keys are still written.
                if (Directory.Exists(ralvavan_webServices + @"\App_data\"))
                {
                    try
                    {
                        XmlElement add_attrib1 = xmlDoc_webConfig.CreateElement("add");
                        add_attrib1.SetAttribute("key", "HomeDirectory");
                        add_attrib1.SetAttribute("value", ralvavan_webServices + @"\App_data\");
                        appSettings_xmlnode.AppendChild(add_attrib1.CloneNode(false));
                    }
                    catch (Exception)
                    {
                    }

                }
                else
                    MessageBox.Show("RALVAVAN web service error: Folder " + ralvavan_webServices + @"\App_data\" + " is missing.");


                // Each site's root is written under its key only when that root holds
                // admin\default.aspx, the same test register_all and checkCassiniRegistration use
                // to decide a site is installed. Example: with only the SQL 2000 and VistaDB roots
                // installed, the section gets HomeDirectory, sql2000 and vistadb, but no sql2005.
                if (File.Exists(ralvavan_root_sql2000 + @"\admin\default.aspx"))
                {
                    try
                    {

                        XmlElement add_attrib2 = xmlDoc_webConfig.CreateElement("add");
                        add_attrib2.SetAttribute("key", "sql2000");
                        add_attrib2.SetAttribute("value", ralvavan_root_sql2000);

                        appSettings_xmlnode.AppendChild(add_attrib2.CloneNode(true));

                    }
                    catch (Exception)
                    {
                    }
                }

                if (File.Exists(ralvavan_root_sql2005 + @"\admin\default.aspx"))
                {
                    try
                    {

                        XmlElement add_attrib3 = xmlDoc_webConfig.CreateElement("add");
                        add_attrib3.SetAttribute("key", "sql2005");
                        add_attrib3.SetAttribute("value", ralvavan_root_sql2005);

                        appSettings_xmlnode.AppendChild(add_attrib3.CloneNode(true));

                    }
                    catch (Exception)
                    {
                    }
                }


                if (File.Exists(ralvavan_root_vistaDB + @"\admin\default.aspx"))
                {
                    try
                    {

                        XmlElement add_attrib = xmlDoc_webConfig.CreateElement("add");
                        add_attrib.SetAttribute("key", "vistadb");
                        add_attrib.SetAttribute("value", ralvavan_root_vistaDB);

                        appSettings_xmlnode.AppendChild(add_attrib.CloneNode(true));

                    }
                    catch (Exception)
                    {
                    }
                }



                // All URL lookups share one try block, so a failure on one site skips the sites
                // after it, while keys already appended stay. The path keys above are built first,
                // so they survive a service failure.
                try
                {
                    if (File.Exists(ralvavan_root_sql2000 + @"\admin\default.aspx"))
                    {
                        string siteUrl = ultiDevCassini_WebServices.GetApplicationUrl(_guid_sql2000);
                        // An empty or null URL means the site is not registered, so no .Site key
                        // is written for it.
                        if (siteUrl != "" && siteUrl != null)
                        {
                            XmlElement add_attrib = xmlDoc_webConfig.CreateElement("add");
                            add_attrib.SetAttribute("key", "sql2000.Site");
                            add_attrib.SetAttribute("value", siteUrl);
                            appSettings_xmlnode.AppendChild(add_attrib.CloneNode(true));
                        }

                    }
                    if (File.Exists(ralvavan_root_sql2005 + @"\admin\default.aspx"))
                    {
                        string siteUrl = ultiDevCassini_WebServices.GetApplicationUrl(_guid_sql2005);
                        if (siteUrl != "" && siteUrl != null)
                        {
                            XmlElement add_attrib = xmlDoc_webConfig.CreateElement("add");
                            add_attrib.SetAttribute("key", "sql2005.Site");
                            add_attrib.SetAttribute("value", siteUrl);
                            appSettings_xmlnode.AppendChild(add_attrib.CloneNode(true));
                        }
                    }


                    if (File.Exists(ralvavan_root_vistaDB + @"\admin\default.aspx"))
                    {
                        string siteUrl = ultiDevCassini_WebServices.GetApplicationUrl(_guid_vistaDB);
                        if (siteUrl != "" && siteUrl != null)
                        {
                            XmlElement add_attrib = xmlDoc_webConfig.CreateElement("add");
                            add_attrib.SetAttribute("key", "vistadb.Site");
                            add_attrib.SetAttribute("value", siteUrl);
                            appSettings_xmlnode.AppendChild(add_attrib.CloneNode(true));
                        }
                    }


                }
                catch (Exception)
                {
                    successfully_Done = false;
                }
                // The rebuilt section is appended as the last child of configuration, and the
                // document is written back to the same file whether or not the lookups succeeded.
                configuration_xml[0].AppendChild(appSettings_xmlnode.CloneNode(true));
                xmlDoc_webConfig.AppendChild(configuration_xml[0]);

                xmlDoc_webConfig.Save(web_config_file);


      

               

            

                // When a lookup failed, the user may restart Cassini. After a fixed 15-second wait
                // the whole method runs again, rebuilding the section from the file just saved.
                // This repeats as long as lookups keep failing and the user answers Yes.
                if (successfully_Done == false)
                {
                    DialogResult result = MessageBox.Show("Attention: \nRALVAVAN Server needs to register in Ultidev Cassini Server. But the Cassini Server is not function properly so it needs to restart. \n\nShould we restart the Cassini Server and try again? Reboot your computer if you see this message again. Error#RegisterCasiniServer#0805310622", "Reboot Ulitdev Server", MessageBoxButtons.YesNo);
                    if (result == DialogResult.Yes)
                    {
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + @"\UltiDev\Cassini Web Server for ASP.NET 2.0\RestartCassiniService.bat");
                        MessageBox.Show("It will take 15 seconds to process. Please wait...");
                        System.Threading.Thread.Sleep(15000);
                        update_RALVAVANWebServices_Config();
                    }
                }
            }
            else
                MessageBox.Show("RALVAVAN web service error: File " + ralvavan_webServices + @"\web.config" + " is missing.");
        }


        /// <summary>
        /// This will register all of it including webservices.
        /// </summary>
        public static void register_all()
        {
            // Five passes per site. If web.config is absent, every pass does nothing.
            for (int i = 0; i < 5; i++)
            {
                // Each pass either finds the site registered and breaks, or registers it, waits 10
                // seconds, restarts Cassini and waits for the service; the next pass then confirms
                // by asking for the URL again. Example: if registration takes effect after the
                // first restart, pass 0 registers and pass 1 sees a URL and breaks.
                try
                { 
                    //register webservices
                    if (File.Exists(ralvavan_webServices + @"\web.config"))
                    {
                      
                        flashmessage.Show("Check RALVAVAN Web Services...", 3000, 90.0f);
                        // A null URL from the service means the web services GUID is not
                        // registered yet.
                        if (ultiDevCassini_WebServices.GetApplicationUrl(_guid_webServices) == null)//register webservices
                        {
                            flashmessage.Show("New Installation. Register RALVAVAN Web Services...",3000,90.0f);
                            // register_webservices lets exceptions through, so a failure here
                            // lands in the catch below.
                            register_webservices();
                            Thread.Sleep(10000);
                            flashmessage.Show("Restart Ultidev Web Services...",3000,90.0f);

                            Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + @"\UltiDev\Cassini Web Server for ASP.NET 2.0\RestartCassiniService.bat");
                            // If the service does not answer within the wait in
                            // UltidevServerReady, this site's loop ends and the next site's loop
                            // starts, with no message to the user.
                            if (!UltidevServerReady())
                            {
                               
                                break;
                            }
                            flashmessage.Show("Confirming registration...", 3000, 90.0f);
                           
                        }
                        else
                        {
                            flashmessage.Show("Complete RALVAVAN Web Services registration.",3000,90.0f);
                            Thread.Sleep(1000);
                            break;
                        }

                    }
                }
                catch//register webservices
                {
                    // Any exception, including one caused by the service being down, leads to a
                    // restart. If the service comes back, the loop tries again; otherwise this
                    // site is given up.
                    Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + @"\UltiDev\Cassini Web Server for ASP.NET 2.0\RestartCassiniService.bat");
                    if (!UltidevServerReady())
                    {
                        break;
                    }


                }
            }

            // The same five-pass pattern repeats for each database site in the order SQL 2000, SQL
            // 2005, VistaDB. Each is gated on admin\default.aspx existing under its root.
            for (int i = 0; i < 5; i++)
            {
                try
                {
                    /*RALVAVAN SQL 2000*/
                    if (File.Exists(ralvavan_root_sql2000 + @"\admin\default.aspx"))
                    {

                        flashmessage.Show("Check RALVAVAN SQL 2000 registration...", 3000, 90.0f);
                        if (ultiDevCassini_WebServices.GetApplicationUrl(_guid_sql2000) == null)
                        {
                            flashmessage.Show("New Installation. Register RALVAVAN SQL 2000 Server...",3000,90.0f);
                            // register_sql2000 catches its own exceptions and returns null after
                            // showing its warnings. A failed registration therefore shows up only
                            // as a null URL on the next pass, not in the catch below.
                            register_sql2000();
                            Thread.Sleep(10000);
                            flashmessage.Show("Restart Ultidev Web Services...",3000,90.0f);

                            Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + @"\UltiDev\Cassini Web Server for ASP.NET 2.0\RestartCassiniService.bat");
                            if (!UltidevServerReady())
                            {
                                break;
                                
                            }

                            flashmessage.Show("Confirm registration...",3000,90.0f);
  
                        }
                        else
                        {
                            flashmessage.Show("Complete registration of RALVAVAN SQL 2000 Server.",3000,90.0f);
                            Thread.Sleep(1000);
                            break;
                        }
                    }

                    
                }
                catch //register RALVAVAN  sql server 2000  in cassini  server,
                {
                    Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + @"\UltiDev\Cassini Web Server for ASP.NET 2.0\RestartCassiniService.bat");
                    if (!UltidevServerReady())
                    {
                        break;
                        
                    }

                    
                }
            }

            for (int i = 0; i < 5; i++)
            {
                try
                {
                    /*RALVAVAN SQL 2005*/
                    if (File.Exists(ralvavan_root_sql2005 + @"\admin\default.aspx"))
                    {

                        flashmessage.Show("Check RALVAVAN SQL 2005 registration...", 3000, 90.0f);
                        if (ultiDevCassini_WebServices.GetApplicationUrl(_guid_sql2005) == null)
                        {
                            flashmessage.Show("New Installation. Register RALVAVAN SQL 2005 Server...",3000,90.0f);
                            register_sql2005();
                            Thread.Sleep(10000);
                            flashmessage.Show("Restart Ultidev Web Services...",3000,90.0f);

                            Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + @"\UltiDev\Cassini Web Server for ASP.NET 2.0\RestartCassiniService.bat");
                            if (!UltidevServerReady())
                            {
                                break;
                                
                            }

                            flashmessage.Show("Confirm registration...",3000,90.0f);  
                        }
                        else
                        {
                            flashmessage.Show("Complete RALVAVAN SQL 2005 registration.",3000,90.0f);
                            Thread.Sleep(1000);
                            break;
                        }
                    }

                    
                }
                catch //register RALVAVAN  sql server 2005  in cassini  server,
                {
                    Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + @"\UltiDev\Cassini Web Server for ASP.NET 2.0\RestartCassiniService.bat");
                    if (!UltidevServerReady())
                    {
                        break;
                        
                    }

                    
                }
            }

            for (int i = 0; i < 5; i++)
            {
                try
                {
                    /*RALVAVAN VistaDB*/
                    if (File.Exists(ralvavan_root_vistaDB + @"\admin\default.aspx"))
                    {

                        // Here the URL is checked before any flash message, so an already
                        // registered VistaDB site shows only the completion text.
                        if (ultiDevCassini_WebServices.GetApplicationUrl(_guid_vistaDB) == null)
                        {
                            flashmessage.Show("Check RALVAVAN VistaDB registration...", 3000, 90.0f);
                            register_vistaDB();
                            Thread.Sleep(10000);
                            flashmessage.Show("Restart Ultidev Web Services...",3000,90.0f);

                            Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + @"\UltiDev\Cassini Web Server for ASP.NET 2.0\RestartCassiniService.bat");
                            if (!UltidevServerReady())
                            {
                                break;
                                
                            }

                            flashmessage.Show("Confirm registration...",3000,90.0f);   
                        }
                        else
                        {
                            flashmessage.Show("Complete VistaDB registration.",3000,90.0f);
                            Thread.Sleep(1000);
                            break;
                        }
                    }

                    
                }
                catch //register RALVAVAN  VistaDB  in cassini  server,
                {
                    Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + @"\UltiDev\Cassini Web Server for ASP.NET 2.0\RestartCassiniService.bat");
                    if (!UltidevServerReady())
                    {
                        break;
                        
                    }

                    
                }
            }


            // Hides the shared FlashMessage once all four loops are done, whatever their outcome.
            flashmessage.Visible = false;

        }



        /// <summary>
        /// This function will return the registration status for RALVAVAN server
        /// and RALVAVAN webservices.  Only if all is true, return true.
        /// </summary>
        /// <returns></returns>
        public static bool checkCassiniRegistration()
        {
            // Starts true and is cleared by any installed site that lacks a URL. Checking
            // continues after the first miss, so every missing site gets its own message.
            bool itExist = true;
            try
            {
                //check registration of ralvavan webservices
                if (File.Exists(ralvavan_webServices + @"\web.config"))
                {
                    // Only a null URL counts as missing here. An empty string counts as
                    // registered, whereas isRalvavanRegistered and
                    // update_RALVAVANWebServices_Config treat it as unregistered.
                    if (ultiDevCassini_WebServices.GetApplicationUrl(_guid_webServices) == null)
                    {
                        MessageBox.Show("RALVAVAN Web Services is not yet registered.");
                        itExist = false;
                    }
                }

                //check registraiton
                if (File.Exists(ralvavan_root_sql2000 + @"\admin\default.aspx"))
                {
                    if (ultiDevCassini_WebServices.GetApplicationUrl(_guid_sql2000) == null)
                    {
                            MessageBox.Show("RALVAVAN SQL 2000 Server is not yet registered.");
                            itExist = false;

                    }
                }


                //check registration
                if (File.Exists(ralvavan_root_sql2005 + @"\admin\default.aspx"))
                {
                    if (ultiDevCassini_WebServices.GetApplicationUrl(_guid_sql2005) == null)
                    {
                            MessageBox.Show("RALVAVAN SQL 2005 Server is not yet registered.");
                            itExist = false;
                    }
                }


                //check registration
                if (File.Exists(ralvavan_root_vistaDB + @"\admin\default.aspx"))
                {

                    if (ultiDevCassini_WebServices.GetApplicationUrl(_guid_vistaDB) == null)
                    {
                        MessageBox.Show("RALVAVAN VistaDB Server is not yet registered.");
                        itExist = false;
                    }
                }
                if (itExist)
                    return (true);
                else
                    return (false);
            }
            catch {

                // Any exception, such as the service not answering, starts the restart batch file
                // and returns false without waiting for Cassini to come back. Messages already
                // shown for earlier sites stay shown.
                Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + @"\UltiDev\Cassini Web Server for ASP.NET 2.0\RestartCassiniService.bat");
                return false;
            }
        }

        /// <summary>
        /// Check if server is ready. If not after 30 seconds, return false
        /// </summary>
        private static bool UltidevServerReady()
        {
            // Gives the restart a 3-second head start before polling begins.
            Thread.Sleep(3000); //wait until server has restarted.

            //wait for the number of seconds until the Server come online.
            for (int wait = 0; wait < 30; wait++)
            {
                // Each poll calls the service once. If it answers at all, whatever URL it returns,
                // the progress bar is hidden and the result is true. Up to 30 polls one second
                // apart follow, so false comes after about 33 seconds plus call time.
                try
                {
                    ultiDevCassini_WebServices.GetApplicationUrl(_guid_webServices);
                    if (flashmessage != null)
                        flashmessage.progressBar1.Visible = false;
                    return (true);
                }
                catch (Exception) { }
                Thread.Sleep(1000);
                if (flashmessage != null) {
                    // Progress is wait*10/3, truncated: wait 0 gives 0, wait 15 gives 50 and wait
                    // 29 gives 96, so the bar never quite reaches 100.
                    flashmessage.progressBar1.Value = (int)(wait * 10.0 / 3);
                    flashmessage.progressBar1.Visible = true;
                }


            }
            return (false);
        }


        /// <summary>
        /// Unregister all RALVAVAN to Cassini Server.
        /// </summary>
        public static void unregister()
        {
            // Removes all four GUIDs with one-second pauses between calls, then starts the Cassini
            // restart batch file without waiting for it to finish.
            UnregisterApplication(_guid_sql2000);
            Thread.Sleep(1000);
            UnregisterApplication(_guid_sql2005);
            Thread.Sleep(1000);
            UnregisterApplication(_guid_vistaDB);
            Thread.Sleep(1000);
            UnregisterApplication(_guid_webServices);
            Thread.Sleep(1000);
            Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + @"\UltiDev\Cassini Web Server for ASP.NET 2.0\RestartCassiniService.bat");

        }

        /// <summary>
        /// The single-site variants neither pause nor restart Cassini.
        /// </summary>
        public static void unregister_sql2000()
        {
            UnregisterApplication(_guid_sql2000);
        }
        public static void unregister_sql2005()
        {
            UnregisterApplication(_guid_sql2005);

        }
        public static void unregister_vistaDB()
        {
            UnregisterApplication(_guid_vistaDB);
        }

        /// <summary>
        /// return the RALVAVAN server URL- first find out URL then add /adim the URL is
        /// the home URL of our RALVAVAN.
        /// </summary>
        /// <returns></returns>
        public static string ralvavanServerPath()
        {
            // The URL from the service is used as it comes, with admin/ appended. A null URL
            // yields just "admin/", since string concatenation treats null as empty.
            if (ultiDevCassini_WebServices != null)
                return ultiDevCassini_WebServices.GetApplicationUrl(_guid_sql2000) + @"admin/";
            else
                return("");
        }

        public static string ApplicationName()
        {
            // Returns an empty string until findApplication or register has set _app. Otherwise
            // the friendly name is read again on every call and cached in _appName.
            if (_app == null)
                return ("");
            else
            {
                _appName = _app.GetFriendlyName();
                return _appName;
            }
        }

        /// <summary>
        /// _app must already be set by findApplication or register.
        /// </summary>
        public static bool App_isRunning()
        {
            return (_app.IsRunning());
        }

        /// <summary>
        /// It returns whether the RALVAVAN server is registered in
        /// Ultidev Cassini.
        /// </summary>
        /// <returns></returns>
        public static bool isRalvavanRegistered()
        {


            // An exception from the service call is not caught here and reaches the caller.
            if (ultiDevCassini_WebServices != null)
            {
                string siteUrl = ultiDevCassini_WebServices.GetApplicationUrl(_guid_sql2000);// get url of the ralvavan server..
                if (siteUrl == "" || siteUrl == null)
                {//if have no url then info server has not been registered.
                    return (false);
                }
                else
                {// if has url then the info server has been registered.
                    return (true);
                }
            }
            else
                return (false);
        }

        
        /*some static variables*/
        private static string casini_exploreLocation = @"\UltiDev\Cassini Web Server for ASP.NET 2.0\UltiDevCassinWebServer2.exe";

        /// <summary>
        /// Each GUID identifies one site both when registering through the metabase and when asking
        /// the service for its URL. Changing one makes this code lose track of a site registered
        /// under the old value.
        /// </summary>
        public static Guid _guid_sql2000 = new Guid("{b70f2b74-a32f-42d5-92d6-cccfb684467f}");
        public static Guid _guid_webServices = new Guid("{ae99f97f-4c25-4d4d-b851-f785981adf73}");
        public static Guid _guid_sql2005 = new Guid("{5d73e120-2981-4ed8-a0aa-ffb13bb6e75c}");
        public static Guid _guid_vistaDB = new Guid("{171cde12-1d43-4105-8a2f-75bdaafe50c1}");

        /// <summary>
        /// Defaults under Program Files. Only the sql2000 root can be changed at run time, through
        /// setRalvavanRoot_Registration.
        /// </summary>
        public static string ralvavan_root_sql2000 = System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + @"\RALVAVAN\One Album Server\WWWROOT";
        /// <summary>
        /// These roots are fixed when the type initializes. Each is tested for admin\default.aspx
        /// to decide whether that site is installed.
        /// </summary>
        public static string ralvavan_root_sql2005 = System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + @"\RALVAVAN\One Album Server\WWWROOT_sql2005";
        public static string ralvavan_root_vistaDB = System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + @"\RALVAVAN\One Album Server\WWWROOT_vistaDB";
        /// <summary>
        /// The web services site: its web.config is both the installed test and the file rewritten
        /// by update_RALVAVANWebServices_Config.
        /// </summary>
        public static string ralvavan_webServices = System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + @"\RALVAVAN\One Album Server\enumdb";
        
        /*Error messages*/
        public static string wrongDotNetVersion = @"Ralvavan Server Application is currently running on .NET 2.0. " +
            "Please (1)go to Start menu > All Programs > Ultidev > Cassini Web Server, click Casini Web Server Explore. " +
            @"(2)Edit ""ZALVERA Personal Server"". " +
            "(3)Click the Target ASP.NET Version pulldown menu and set it to 2.0. (4)Try again.";
        public static string serverFailedToRegister = @"Ralvavan Server Application failed to register in Ultidev Cassini server. " +
            "Please (1)go to Start menu > All Programs > Ultidev > Cassini Web Server, click " +
            @"""Restart Casini for ASP.NET.."" Wait for Casini restart to complete then try to connect " +
            "to RALVAVAN server again.\n" +
            "If you see this messge again, reboot the server PC then try to connect to RALVAVAN Server again.";


        /// <summary>
        /// This is assigned by the constructor and by findApplication.
        /// </summary>
        static Metabase metabase;
        /// <summary>
        /// Set by findApplication and by each successful register call. register_webservices does
        /// not touch it.
        /// </summary>
        static ApplicationEntry _app = null;
        /// <summary>
        /// Holds the last name read by ApplicationName.
        /// </summary>
        private static string _appName = null;
        
    }
}
