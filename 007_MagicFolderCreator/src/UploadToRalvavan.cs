/*
 * Reads an XML list of magic folders and writes each folder's topics and paths to a database
 * account through MagicFolder_2in1, reporting progress, interruption and completion through static
 * events. Send does all of the work. It checks the file and engine name, then walks every
 * /magicfolders/folder element. For each one it builds a MagicFolder_2in1, adds and saves the
 * topics, then adds URIs and saves them. The constructors only attach empty handlers and
 * optionally store the two stop signals, which are static and so shared by every instance. A
 * caller sets StopUploading to ask Send to halt; Send checks it once per folder.
 */
using System.IO;
using System.Xml;
using Ralvavan.SQL;
using System.Windows.Forms;
using System.Xml.XPath;
using System.Threading;
using MagicFolder_2in1;

namespace MagicFolderCreator
{
    public class UploadToRalvavan
    {
        /// <summary>
        /// ACCOUNT_DOES_NOT_EXIT is an alias with the same value, 1, as Account_NotExist; Send
        /// itself raises only Interrupt_ByUser.
        /// </summary>
        public enum ERROR {Account_NotExist=1, Interrupt_ByUser=2, ACCOUNT_DOES_NOT_EXIT=Account_NotExist, CANNOT_CONNECT_SERVER=3};

        public delegate void MagicFolderUploadingEventDelegate(int folderCounts_,int fileCounts_, string folderPath);
        public delegate void MagicFolderUploadingErrorEventDelegate(ERROR error);
        public delegate void MagicFolderUploadingCompleteEventDelegate();

        /// <summary>
        /// Send raises these events without a null check, so the no-op handlers attached by either
        /// constructor keep them non-empty; each new instance adds one more handler.
        /// </summary>
        public static event MagicFolderUploadingEventDelegate magicFolderUploadingEvent;
        public static event MagicFolderUploadingErrorEventDelegate magicFolderUploading_ErrorEvent;
        public static event MagicFolderUploadingCompleteEventDelegate magicFolderUploadingCompleteEvent;

        /// <summary>
        /// When true, Send adds each path element as a named URI; when false, it adds each file
        /// element joined to the folder's first path.
        /// </summary>
        public static bool uploadFoldersOnly = true;

        public UploadToRalvavan()
        {
           magicFolderUploadingEvent += new MagicFolderUploadingEventDelegate(UploadToRalvavan_magicFolderUploadingEvent);
           magicFolderUploading_ErrorEvent += new MagicFolderUploadingErrorEventDelegate(UploadToRalvavan_magicFolderUploading_ErrorEvent);
           magicFolderUploadingCompleteEvent += new MagicFolderUploadingCompleteEventDelegate(UploadToRalvavan_magicFolderUploadingCompleteEvent);
        }

        /// <summary>
        /// The signals go into static fields, so the most recently constructed instance decides
        /// which signals every later Send call uses.
        /// </summary>
        public UploadToRalvavan(ManualResetEvent eventStop, ManualResetEvent eventStopped)
        {
            magicFolderUploadingEvent += new MagicFolderUploadingEventDelegate(UploadToRalvavan_magicFolderUploadingEvent);
            magicFolderUploading_ErrorEvent += new MagicFolderUploadingErrorEventDelegate(UploadToRalvavan_magicFolderUploading_ErrorEvent);
            magicFolderUploadingCompleteEvent += new MagicFolderUploadingCompleteEventDelegate(UploadToRalvavan_magicFolderUploadingCompleteEvent);

            StopUploading = eventStop;
            UploadingHasStopped = eventStopped;
        }

        void UploadToRalvavan_magicFolderUploadingCompleteEvent(){}

        void UploadToRalvavan_magicFolderUploading_ErrorEvent(ERROR error){}

        void UploadToRalvavan_magicFolderUploadingEvent(int folderCounts_, int fileCounts_, string folderPath) { }
        
        /// <summary>
        /// StopUploading is polled with a zero timeout, and UploadingHasStopped is set by Send just
        /// before it returns early.
        /// </summary>
        public static ManualResetEvent StopUploading;
        public static ManualResetEvent UploadingHasStopped;

        public static void Send(string xmlFilePath, string serverType, string accountName)
        {
            if (!File.Exists(xmlFilePath)) 
            {
                    MessageBox.Show("You have specified an invalid file");
                    return; 
            }
            // A null or empty engine name or account name makes Send return without a message or
            // any event.
            if (serverType != null && accountName != null && serverType != "" && accountName != ""){
                sqlTypes engine = Names.stringToSqlTypes(serverType);
                // sqlTypes.none is the result for an engine name the mapping does not recognise.
                if (engine == sqlTypes.none) {
                    MessageBox.Show("Database engine type '" + serverType + "' does not exist. Please select a different database engine.");
                    return;
                }
                XPathDocument doc = new XPathDocument(xmlFilePath);
                XPathNavigator navigator = doc.CreateNavigator();
                XPathExpression expr = navigator.Compile("/magicfolders/folder");
                XPathNodeIterator iterator = navigator.Select(expr);
                XmlDocument xdoc = new XmlDocument();
                int folderCounts = 0;
                while (iterator.MoveNext())
                {
                    // The count rises for every selected node, before the element check, so it is
                    // the 1-based position of the folder in the file.
                    folderCounts++;
                    MagicFolder_2in1.MagicFolder_2in1 mgfolder = new MagicFolder_2in1.MagicFolder_2in1(engine, accountName);
                    if (iterator.Current.NodeType == XPathNodeType.Element)
                    {
                        // Copying the InnerXml into a new element lets GetElementsByTagName search
                        // the folder's descendants; attributes on the folder element itself are
                        // not carried over.
                        XmlNode node = xdoc.CreateElement("folder");
                        node.InnerXml = iterator.Current.InnerXml;
                        XmlElement folder2 = (XmlElement)node;
                        string folderPath = folder2.GetElementsByTagName("path")[0].InnerText;
                        XmlNodeList topicList = folder2.GetElementsByTagName("topic");
                        int fileCounts = 0;
                        // A folder with no topic elements is skipped entirely: nothing is saved,
                        // no progress event fires and the stop signal is not checked.
                        if (topicList != null && topicList.Count > 0)
                        {
                            foreach (XmlNode topic in topicList)
                            {
                                mgfolder.addTopic(topic.InnerText);
                            }
                            mgfolder.Save();
                            //process files that matches parsing rules
                            if (!uploadFoldersOnly)
                            {
                                XmlNodeList fileList = folder2.GetElementsByTagName("file");
                                string path;
                                foreach (XmlNode file in fileList)
                                {
                                    // File entries are taken as relative to the folder path and
                                    // joined with the directory separator.
                                    path = folderPath + Path.DirectorySeparatorChar + file.InnerText;
                                    // For example, on Windows a folder path C:\docs and a file
                                    // entry a.txt become C:\docs\a.txt.
                                    mgfolder.AddUri(path);
                                    fileCounts++;
                                    magicFolderUploadingEvent(folderCounts, fileCounts, folderPath);
                                }
                            }
                            else
                            {
                                XmlNodeList pathList = folder2.GetElementsByTagName("path");
                                foreach (XmlElement pathElement in pathList)
                                {
                                    string path = pathElement.InnerText;
                                    // GetAttribute returns an empty string when the attribute is
                                    // absent, so a missing or blank name falls back to the path
                                    // itself.
                                    string name = string.IsNullOrEmpty(pathElement.GetAttribute("name")) ? path : pathElement.GetAttribute("name");
                                    
                                    mgfolder.AddUri(path, name);

                                    // Rooted paths count as files only when they have an
                                    // extension, so C:\docs\a.txt counts and C:\docs does not;
                                    // relative paths always count. The progress event fires for
                                    // every path either way.
                                    if(path != null)
                                    {
                                        if (Path.IsPathRooted(path))
                                        {
                                            if (Path.GetExtension(path) != "")
                                            fileCounts++;
                                        }
                                        else
                                            fileCounts++;
                                    }
                                    magicFolderUploadingEvent(folderCounts, fileCounts, folderPath);
                                }
                            }

                            //There is a dead signal from parent thread
                            if (StopUploading != null && StopUploading.WaitOne(0, true))
                            {//Terminate
                                // On a stop request the stopped signal is set before the error
                                // event, and the completion event is never raised. The current
                                // folder's topics are already saved, but its URIs are not.
                                if (UploadingHasStopped != null)
                                    UploadingHasStopped.Set();
                                magicFolderUploading_ErrorEvent(ERROR.Interrupt_ByUser);
                                return;
                            }


                            // URIs reach the database only after the stop check has passed for
                            // this folder.
                            mgfolder.SaveUriToDatabase();
                        }
                    }
                }
                // Raised once after the loop, even when some folders were skipped for having no
                // topics.
                magicFolderUploadingCompleteEvent();
            }
        }
    }
}
