/*
 * Watches one folder tree for file and folder changes, turns the raw events into EnrollFiles
 * records and keeps them in a history list that every instance shares. Watcher callbacks only
 * queue the raw event and start a one-second timer. The timer's drain converts each queued event
 * to a numeric type (5 rename, 6 change, 2 delete, 3 create) and stages it in a shared static
 * list. processFileSystemEvents then filters the staged records, raises AddFileNodesEvent and
 * appends them to the history. A second timer writes the history to an XML file every 30 minutes,
 * and loadHistoryFromFile reads it back. Set watchPath and fileWatchType before calling config(),
 * because config reads them once and starts raising events.
 */
using ELVETIA;
using System;
using System.Windows.Forms;
using System.IO;
using System.Collections;
using System.Collections.Generic;
using System.Xml;
using System.Timers;

namespace ObmeTor
{
    /// <summary>
    /// One instance watches one directory; the timers, the staging list, the history list and the
    /// event are static, so all instances share them.
    /// </summary>
    public class ObmeTor : IDisposable
    {
        /// <summary>
        /// Extensions are separated by "|" and matched as whole entries through
        /// UserSetting.hasFileType; this is the default per-instance filter and the default
        /// extension library.
        /// </summary>
        public static string DefaultFileTypes = ".txt|.ppt|.xls|.doc|.eml|.jpg|.tiff|.tif|.png|.gif|.pdf|.zip|.xml|.rtf|.bmp|.pot|.mpg|.mp3|.msg|.wmv|.avi|.wma|.psd|.cpp|.cs|.vb|.mov|.url|.lnk";
        /// <summary>
        /// Caps only how many entries saveHistoryToFile writes; the in-memory list can grow past
        /// it.
        /// </summary>
        public static int MAX_NO_OF_FILE_HISTORY = 500;
        /// <summary>
        /// Built once when the type is first used, from the user's Personal folder.
        /// </summary>
        public static string HistoryFileName = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\Ralvavan Saved Files\\Personal Settings\\" + "RALVAVAN_FileHistory.xml";
        const int fileListMax = 300;
        private string sql_account = null;

        private string sql_ = null;
        /// <summary>
        /// Raw FileSystemEventArgs and RenamedEventArgs, queued by the watcher callbacks on their
        /// threads and drained from index 0 by pushFileSystemEvent; each instance has its own
        /// queue.
        /// </summary>
        private System.Collections.ArrayList LogWatcherEvents = new System.Collections.ArrayList();
        public string watchPath
        {
            get { return watchPath_; }
            set { watchPath_ = value; }
        }
        public string fileWatchType
        {
            get { return fileWatchType_; }
            set { fileWatchType_ = value; }
        }
        public string watchFilter
        {
            get { return watchFilter_; }
            set { watchFilter_ = value; }
        }
        public string dropZone
        {
            get { return dropZone_; }
            set { dropZone_ = value; }
        }
        private string watchPath_ = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
        private string fileWatchType_ = DefaultFileTypes;
        private string watchFilter_ = "*.*";
        private string dropZone_ = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\_DropZone_toRALVAVAN";
        /// <summary>
        /// Created with the instance but idle until config() sets its path and enables events.
        /// </summary>
        private FileSystemWatcher watcher = new FileSystemWatcher();
        /// <summary>
        /// One flag for all instances, so only one processFileSystemEvents pass at a time works on
        /// the shared staging list.
        /// </summary>
        private static bool processingFWEvents = false;
        /// <summary>
        /// Staging list of EnrollFiles that all instances fill and any instance's
        /// processFileSystemEvents may drain.
        /// </summary>
        private static ArrayList FileSystemEventList = new ArrayList();
        public delegate void AddFileNodes(EnrollFiles enFiles);
        /// <summary>
        /// Static, so a subscriber receives records from every instance.
        /// </summary>
        public static event AddFileNodes AddFileNodesEvent;
        public string sqlType
        {
            get { return sql_; }
            // The setter pushes the new type with whatever account is currently set; in the
            // constructor that account is still null, and the account setter then repeats the call
            // with both values.
            set
            {
                sql_ = value;
                ELVETIA.SQLTalk.setUpAccount(value, this.sqlAccount);
            }
        }
        public string sqlAccount
        {
            get { return sql_account; }
            set
            {
                sql_account = value;
                ELVETIA.SQLTalk.setUpAccount(this.sqlType, value);
            }
        }


        /// <summary>
        /// Shared by every instance; the fileList setter copies into this same list object instead
        /// of replacing it.
        /// </summary>
        private static System.Collections.Generic.List<EnrollFiles> fileList_ = new List<EnrollFiles>();
        public List<EnrollFiles> fileList
        {
            get { return fileList_; }
            set { fileList_.Clear(); fileList_.AddRange(value); }
        }

        /// <summary>
        /// Every constructor adds its own handler to these static timers, so one tick runs
        /// Clock_Elapsed or historyClock_Elapsed once for each instance created; each Clock_Elapsed
        /// drains only its own instance's queue.
        /// </summary>
        private static System.Timers.Timer Clock = new System.Timers.Timer();
        private static System.Timers.Timer historyClock = new System.Timers.Timer();
        /// <summary>
        /// Per-instance re-entry guard for pushFileSystemEvent.
        /// </summary>
        private bool fwEventsComing = false;

        public ObmeTor(string sqlType_, string sqlAccount_)
        {
            this.sqlType = sqlType_;
            this.sqlAccount = sqlAccount_;

            Clock.Elapsed += new ElapsedEventHandler(Clock_Elapsed);
            // AutoReset is left at its default, but Clock_Elapsed stops the timer at once, so it
            // acts as a one-shot delay that the watcher callbacks start again.
            Clock.Enabled = false;
            Clock.Interval = 1000;//1 seconds

            historyClock.Elapsed += new ElapsedEventHandler(historyClock_Elapsed);
            // 30 × 60 × 1000 = 1,800,000 ms.
            historyClock.Interval = 30 * 60 * 1000;//30 minutes
            historyClock.Start();

            // processFileSystemEvents invokes AddFileNodesEvent without a null check; this
            // subscription keeps the event non-null once any instance exists.
            ObmeTor.AddFileNodesEvent += new AddFileNodes(ObmeTor_addFileNodes);
        }

        private void ObmeTor_addFileNodes(EnrollFiles enFiles)
        {
        }

        /// <summary>
        /// Reads the backing fields, so later changes to watchPath or fileWatchType do not reach a
        /// running watcher. A path that does not exist makes FileSystemWatcher throw here;
        /// activateUserSetting catches that. Each call subscribes the four handlers again.
        /// </summary>
        public void config()
        {
            watcher.IncludeSubdirectories = true;
            // LastAccess lets plain reads raise Changed; such events become type 6 and are dropped
            // later by the three-minute last-write test.
            watcher.NotifyFilter = NotifyFilters.FileName | NotifyFilters.DirectoryName | NotifyFilters.LastWrite | NotifyFilters.LastAccess | NotifyFilters.CreationTime;
            watcher.Filter = watchFilter_;
            watcher.Path = watchPath_;
            watcher.Changed += new FileSystemEventHandler(watcher_Changed);
            watcher.Created += new FileSystemEventHandler(watcher_Created);
            watcher.Deleted += new FileSystemEventHandler(watcher_Deleted);
            watcher.Renamed += new RenamedEventHandler(watcher_Renamed);
            watcher.EnableRaisingEvents = true;
        }
        /// <summary>
        /// Empties the history shared by all instances, not only this one.
        /// </summary>
        public void clearHistory()
        {
            fileList_.Clear();
        }
        public static void saveHistoryToFile()
        {
            XmlDocument doc = new XmlDocument();

            XmlDeclaration xmlDeclaration = doc.CreateXmlDeclaration("1.0", "utf-8", null);
            // With no document element yet, the declaration is simply appended as the first node.
            doc.InsertBefore(xmlDeclaration, doc.DocumentElement);

            XmlElement log = doc.CreateElement("Log");

            // Keeps at most MAX_NO_OF_FILE_HISTORY entries, taken from the newest end. With 620
            // entries and a cap of 500, limit is 120, so indexes 120 to 619 are written.
            int limit = (fileList_.Count - MAX_NO_OF_FILE_HISTORY) > 0 ? (fileList_.Count - MAX_NO_OF_FILE_HISTORY) : 0;
            EnrollFiles ef = new EnrollFiles();
            // Walks forwards, so the file holds events in the in-memory order, oldest first, and a
            // reloaded list keeps it.
            for (int i = limit; i < fileList_.Count; i++)
            {
                XmlElement ev = doc.CreateElement("Event");
                ef = fileList_[i];
                ev.SetAttribute("OldPath", ef.oldPath);
                ev.SetAttribute("Time", ef.time.ToString());
                ev.SetAttribute("Path", ef.path);
                // The numeric type is stored as text through EventTypeS; loadHistoryFromFile turns
                // it back with StringToInt.
                EventTypeS ets = new EventTypeS(ef.eventType);
                ev.SetAttribute("EventType", ets.ToString());

                log.AppendChild(ev);
                // Appending a node that is already in the document moves it, so the document ends
                // up with a single Log element. With an empty history it is never appended.
                doc.AppendChild(log);
            }
            // A failed save is logged and not rethrown, so the 30-minute timer keeps running.
            try
            {
                if (!Directory.Exists(Path.GetDirectoryName(ObmeTor.HistoryFileName)))
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(ObmeTor.HistoryFileName));
                }
                doc.Save(ObmeTor.HistoryFileName);
            }
            catch (Exception ex)
            {
                ConfigExe.Logger.LogPath = Form1.LogFileName;
                ConfigExe.Logger.Instance.Write(
                ConfigExe.LogEventType.SingleError,
                "Save History File: " + ex.Message);
            }
        }
        public static void loadHistoryFromFile()
        {
            // Cleared first, so a missing or unreadable file leaves the history empty rather than
            // keeping old entries.
            fileList_.Clear();
            if (!File.Exists(ObmeTor.HistoryFileName))
                return;
            XmlDocument doc = new XmlDocument();
            // With no resolver, external DTDs and entities referenced by the file are not fetched.
            doc.XmlResolver = null;
            try
            {
                doc.Load(ObmeTor.HistoryFileName);
            }
            catch (Exception ex)
            {
                ConfigExe.Logger.LogPath = Form1.LogFileName;
                ConfigExe.Logger.Instance.Write(
                      ConfigExe.LogEventType.SingleError,
                      "History File Load: " + ex.Message
                      );
            }
            XmlNodeList ens = doc.SelectNodes("Log/Event");
            EnrollFiles ef;
            foreach (XmlNode n in ens)
            {
                ef = new EnrollFiles();

                // Each Event needs all four attributes; a missing one makes the indexer return
                // null and the load throws with the list partly filled. Paths come back
                // lower-cased.
                ef.path = n.Attributes["Path"].Value.ToLower();
                ef.oldPath = n.Attributes["OldPath"].Value.ToLower();
                // Parsed with the current culture, matching the DateTime.ToString used when
                // saving.
                ef.time = Convert.ToDateTime(n.Attributes["Time"].Value);
                string sType = n.Attributes["EventType"].Value.ToLower();
                EventTypeS ets = new EventTypeS();
                ef.eventType = ets.StringToInt(sType);

                fileList_.Add(ef);
            }
        }
        /// <summary>
        /// Records outside the watched types are silently ignored. The lock object is the same list
        /// that the fileList property returns.
        /// </summary>
        public void AddToHistoryList(string path, string oldpath, DateTime time, int eventType)
        {
            if (!isWatchFileType(path))
                return;

            EnrollFiles ef = new EnrollFiles();
            ef.time = time;
            ef.path = path;
            ef.oldPath = oldpath;
            ef.eventType = eventType;
            lock (fileList_) fileList.Add(ef);
        }
        /// <summary>
        /// The bulk overload adds the records as given, without the file-type filter; a null list
        /// is ignored.
        /// </summary>
        public void AddToHistoryList(List<EnrollFiles> arr)
        {
            if (arr != null)
            {
                lock (fileList_) fileList.AddRange(arr);
            }
        }
        public void AddToHistoryList(string path, DateTime time, int eventType)
        {
            AddToHistoryList
                (path, "", time, eventType);
        }
        public void AddToHistoryList(EnrollFiles ef)
        {
            // It goes through the file type filter again.
            AddToHistoryList(ef.path, ef.oldPath, ef.time, ef.eventType);
        }
        private bool isWatchFileType(string path)
        {
            // Whole entries of the joined type string only, so ".do" does not match ".doc". A path
            // with no extension (a folder) always matches: the Recent Folders list is built from
            // those. Names starting with "~" are rejected as temporary files.
            string fileExt = System.IO.Path.GetExtension(path).ToLower();
            string fileName = System.IO.Path.GetFileName(path);
            if ((fileExt == "" || UserSetting.hasFileType(fileWatchType_, fileExt)) && (!fileName.StartsWith("~")))
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// Returns null, not an empty list, when the history is empty. Otherwise it cleans and
        /// sorts by time through RemoveRepeatingEvents. It then replaces the entries that existed
        /// when it started with the cleaned ones, so records added meanwhile stay after them. Any
        /// exception is swallowed, and the caller gets whatever the result holds, possibly an empty
        /// list.
        /// </summary>
        public System.Collections.Generic.List<EnrollFiles> getHistoryList()
        {
            if (fileList.Count == 0)
            {
                return null;
            }
            System.Collections.Generic.List<EnrollFiles> result = new System.Collections.Generic.List<EnrollFiles>();

            RemoveRepeatingEvents rre = new RemoveRepeatingEvents();
            try
            {
                int StartingCount = fileList.Count;

                System.Collections.Generic.List<EnrollFiles> hugeListEF = rre.cleanUpAndSort
                    (fileList, EnrollFilesCompareField.time, true);
                if (fileList.Count > 0 && hugeListEF != null)
                {

                    result.AddRange(hugeListEF);
                }

                if (result.Count > 0)
                {
                    lock (fileList_)
                    {
                        // Removes at most the current count, in case the list shrank meanwhile: 10
                        // at the start, then cleared down to 4, removes 4. With 10 at the start
                        // and 12 now, it removes 10, and the 2 newer records stay behind the
                        // inserted result.
                        fileList.RemoveRange(0, StartingCount >= fileList.Count ? this.fileList.Count : StartingCount);
                        fileList.InsertRange(0, result);
                    }
                }
            }
            catch { }
            return result;
        }
        /// <summary>
        /// This is a watcher event
        /// </summary>
        /// <param name="source"></param>
        /// <param name="e"></param>
        private void watcher_Changed(object source, FileSystemEventArgs e)
        {
            // The clock starts even when the path is filtered out, so a tick may find nothing to
            // drain; the other three callbacks work the same way.
            if (isWatchFileType(e.FullPath))
                lock (LogWatcherEvents) LogWatcherEvents.Add(e);
            if (!Clock.Enabled) Clock.Start();
        }
        private void watcher_Created(object source, FileSystemEventArgs e)
        {
            if (isWatchFileType(e.FullPath))
                lock (LogWatcherEvents) LogWatcherEvents.Add(e);
            if (!Clock.Enabled) Clock.Start();
        }
        private void watcher_Renamed(object source, RenamedEventArgs e)
        {
            if (isWatchFileType(e.FullPath))
                lock (LogWatcherEvents) LogWatcherEvents.Add(e);
            if (!Clock.Enabled) Clock.Start();
        }
        private void watcher_Deleted(object sender, FileSystemEventArgs e)
        {
            if (isWatchFileType(e.FullPath))
                lock (LogWatcherEvents) LogWatcherEvents.Add(e);
            if (!Clock.Enabled) Clock.Start();
        }
        private void pushFileSystemEvent()
        {
            // Guards against a second drain of this instance's queue while one is running.
            if (fwEventsComing == true) return;
            fwEventsComing = true;
            try
            {
                while (LogWatcherEvents.Count > 0)
                {
                    // Read without the lock and removed only after handling, so the item stays at
                    // the head until it has been staged.
                    object o = LogWatcherEvents[0];
                    EnrollFiles ef = new EnrollFiles();
                    if (o is RenamedEventArgs)
                    {
                        ef.oldPath = ((RenamedEventArgs)o).OldFullPath;
                        ef.path = ((RenamedEventArgs)o).FullPath;
                        ef.time = DateTime.Now;
                        // Renames carry both names; processFileSystemEvents uses the old one to
                        // decide whether the rename counts as a new record.
                        ef.eventType = 5;
                    }
                    else
                    {
                        // The change type is matched by its enum name; the numbers set here are
                        // the codes used by processFileSystemEvents and the saved history.
                        string changeType = ((System.IO.FileSystemEventArgs)o).ChangeType.ToString();
                        switch (changeType)
                        {
                            case "Renamed":
                                break;
                            case "Changed":
                                ef.eventType = 6;
                                break;
                            case "Deleted":
                                ef.eventType = 2;
                                break;
                            case "Created":
                                ef.eventType = 3;
                                break;
                            default:
                                break;
                        }
                        ef.path = ((System.IO.FileSystemEventArgs)o).FullPath;
                        ef.time = DateTime.Now;
                        ef.oldPath = "";
                    }
                    if (isWatchFileType(ef.path))
                    {
                        lock (FileSystemEventList) FileSystemEventList.Add(ef);
                    }
                    // Flushes mid-drain once more than 400 records are staged, so a burst of
                    // events is handed on in batches: the 401st staged record triggers a pass.
                    if (FileSystemEventList.Count > 400)
                    {
                        processFileSystemEvents();
                    }
                    if (LogWatcherEvents.Count > 0)
                    {
                        lock (LogWatcherEvents) LogWatcherEvents.RemoveAt(0);
                    }
                }
            }
            catch
            {
                if (LogWatcherEvents.Count > 0)
                {
                    lock (LogWatcherEvents) LogWatcherEvents.RemoveAt(0);
                }
            }
            finally
            {
                fwEventsComing = false;
                // Always runs, so whatever was staged is processed even after a failure.
                processFileSystemEvents();
            }
        }
        private void processSingleFileEvents(EnrollFiles ef)
        {
            try
            {
                switch (ef.eventType)
                {
                    case 6://update file
                        if (System.IO.File.Exists(ef.path))//not a directory
                        {
                            TimeSpan tsDif = ef.time - System.IO.File.GetLastWriteTime(ef.path);
                            if (tsDif.Duration().TotalMinutes > 3)//too late or futureStamp ==> not a true update
                            {
                                ef = null;
                            }
                            else
                            {
                                ef.eventType = 1;
                            }
                        }
                        else if (System.IO.Directory.Exists(ef.path))
                        {
                            TimeSpan tsDif = ef.time - System.IO.Directory.GetLastWriteTime(ef.path);
                            if (tsDif.Duration().TotalMinutes > 3)
                            {
                                ef = null;
                            }
                            else
                            {
                                ef.eventType = 1;
                            }
                        }
                        else
                        {
                            ef = null;
                        }
                        break;
                    case 5://renameFile
                        if (isWatchFileType(ef.path) == true && isWatchFileType(ef.oldPath) == false)
                        {
                            ef.eventType = 1;//new enroll
                        }
                        if (isWatchFileType(ef.path) == false && isWatchFileType(ef.oldPath) == true)
                        {
                            ef.eventType = 1;
                        }
                        break;
                    case 2://delete, native return value for delete is 2
                        break;
                    case 3://create, native return value for create is 3
                        break;
                    case 4://shortcut file created，native return value for this is 4, not in use for now
                        break;
                }
            }
            catch { }
            finally
            {
                ObmeTor.processingFWEvents = false;//reset if something wrong
            }
        }
        /// <summary>
        /// The existing-comment guard is static, so a pass from any instance blocks the others,
        /// which then return at once and leave their records staged for a later pass.
        /// </summary>
        private void processFileSystemEvents()
        {
            if (ObmeTor.processingFWEvents == true) return;//預防再次處理同樣的Events
            try
            {
                ObmeTor.processingFWEvents = true;

                ArrayList tempFileSystemEventList = new ArrayList();
                if (FileSystemEventList != null)
                {
                    lock (FileSystemEventList) tempFileSystemEventList.AddRange(FileSystemEventList);
                }

                // Drains from the head; each record is removed only after its type has been
                // settled.
                while (FileSystemEventList.Count > 0)
                {
                    EnrollFiles ef = (EnrollFiles)FileSystemEventList[0];
                    if (isWatchFileType(ef.path))//only process the watchtype file here
                    {

                        switch (ef.eventType)
                        {
                            // An event counts as a real update (type 1) only if the item's last
                            // write time is within three minutes of the event time. For example,
                            // an event at 10:05 on a file written at 10:04 is kept, while a read
                            // of a file last written hours earlier is dropped, as is a path that
                            // no longer exists.
                            case 6://update file
                                if (System.IO.File.Exists(ef.path))//not a directory
                                {
                                    TimeSpan tsDif = ef.time - System.IO.File.GetLastWriteTime(ef.path);
                                    if (tsDif.Duration().TotalMinutes > 3)//too late or futureStamp ==> not a true update
                                    {
                                        ef = null;
                                    }
                                    else
                                    {
                                        ef.eventType = 1;
                                    }
                                }
                                else if (System.IO.Directory.Exists(ef.path))
                                {
                                    TimeSpan tsDif = ef.time - System.IO.Directory.GetLastWriteTime(ef.path);
                                    if (tsDif.Duration().TotalMinutes > 3)
                                    {
                                        ef = null;
                                    }
                                    else
                                    {
                                        ef.eventType = 1;
                                    }
                                }
                                else
                                {
                                    ef = null;
                                }
                                break;
                            case 5://renameFile
                                // Renaming from an unwatched name to a watched one becomes type 1;
                                // a rename between two watched names stays type 5.
                                if (isWatchFileType(ef.path) == true && isWatchFileType(ef.oldPath) == false)
                                {
                                    ef.eventType = 1;//new enroll
                                }
                                if (isWatchFileType(ef.path) == false && isWatchFileType(ef.oldPath) == true)
                                {
                                    ef.eventType = 1;
                                }
                                break;
                            case 2://delete, native return value for delete is 2
                                break;
                            case 3://create, native return value for create is 3
                                break;
                            case 4://shortcut file created，native return value for this is 4, not in use for now
                                break;
                        }
                        // Removed before the event is raised, so if a subscriber throws, the loop
                        // ends without handling this record again.
                        lock (FileSystemEventList) FileSystemEventList.RemoveAt(0);
                        if (ef != null)
                        {
                            // Subscribers get the record first; AddToHistoryList then applies the
                            // type filter once more and adds it to the shared history.
                            ObmeTor.AddFileNodesEvent(ef);
                            this.AddToHistoryList(ef);
                        }
                    }
                    else
                    {
                        lock (FileSystemEventList) FileSystemEventList.RemoveAt(0);
                    }
                }
            }
            catch
            { }
            finally
            {
                ObmeTor.processingFWEvents = false;
            }
        }
        private void Clock_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            // Stopped before draining, so this tick does not repeat while a slow drain runs; the
            // watcher callbacks restart it.
            Clock.Stop();
            try
            {
                if (LogWatcherEvents.Count > 0)
                {
                    pushFileSystemEvent();
                }
            }
            catch (Exception ex)
            {
                // Runs on a timer thread, so the message box is shown from that thread.
                MessageBox.Show("RALVAVAN is having issue to log File/Folder activities. Error Code: INFOMAT_FileWatch 0711081032." + "\n" + ex.Message);
            }
        }
        protected void Dispose(bool disposing)
        {
        }
        /// <summary>
        /// Only the watcher is released; queued events and the shared history are left as they are.
        /// </summary>
        public void Dispose()
        {
            if (watcher != null)
            {
                watcher.Dispose();
            }
        }
        /// <summary>
        /// Saves the shared history, so every instance's handler writes the same list.
        /// </summary>
        private void historyClock_Elapsed(object sender, ElapsedEventArgs e)
        {
            saveHistoryToFile();
        }
    }
}
