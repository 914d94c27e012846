/*
 * Holds one user's watch settings: a shared library of extensions, a map from lower-cased
 * directory path to a checked flag, and a map from the same keys to a "|"-separated list of
 * watched types, plus the SQL type and account strings. setToDefault or loadSettingFromFile fills
 * the maps, and saveSettingToFile writes them back as XML. activateUserSetting builds one ObmeTor
 * watcher for each checked directory that has a types entry and disposes any earlier set;
 * deactivateUserSetting disposes them. Paths are trimmed and lower-cased before use as keys, so
 * lookups ignore case.
 */
using System;
using System.Collections;
using System.IO;
using System.Xml;
using System.Windows.Forms;

namespace ObmeTor
{
    public class UserSetting
    {
        /// <summary>
        /// Static, so the library is shared by all instances, and each constructor call or
        /// setToDefault resets it for all of them.
        /// </summary>
        private static string fileTypesLibrary_ = ObmeTor.DefaultFileTypes;
        /// <summary>
        /// Lower-cased trimmed path mapped to a bool: true means the directory should be watched.
        /// </summary>
        private Hashtable WatchDirectories_ = new Hashtable();
        /// <summary>
        /// Same keys as WatchDirectories_, each mapped to a "|"-separated list of extensions.
        /// </summary>
        private Hashtable WatchFileTypes_ = new Hashtable();
        public string SQLType = "sql2000";
        public string SQLType_search = "none";
        public string SQLAccount = "";
        public string SQLAccount_search = "";
        /// <summary>
        /// Holds the watchers built by activateUserSetting; it is null after deactivation or a
        /// failed activation.
        /// </summary>
        public ObmeTor[] fileWatcher;

        /// <summary>
        /// Always starts from the defaults, which also resets the shared library.
        /// </summary>
        public UserSetting()
        {
            setToDefault();
        }

        public string getFileTypesLibrary
        {
            get
            {
                return fileTypesLibrary_;
            }
        }

        /// <summary>
        /// Accepts "|"-separated entries that start with "." and are 4 or 5 characters long, so
        /// ".doc" and ".tiff" are added, while ".cs" and "doc" are skipped. Entries are not
        /// lower-cased or checked for duplicates.
        /// </summary>
        public void addFileTypesLibrary(string sEntry)
        {
            sEntry = sEntry.Trim();
            string[] slist = sEntry.Split('|');

            foreach (string s in slist)
            {
                if (s.StartsWith(".") && s.Length > 3 && s.Length < 6)
                {
                    if (fileTypesLibrary_ != "" && fileTypesLibrary_ != null)
                    {
                        fileTypesLibrary_ += "|" + s;
                    }
                    else
                    {
                        fileTypesLibrary_ = s;
                    }
                }
            }
        }
        /// <summary>
        /// True when aType is a whole entry of the "|"-separated list types: ".doc" is not one of
        /// ".docx|.txt".
        /// </summary>
        public static bool hasFileType(string types, string aType)
        {
            return ("|" + types + "|").IndexOf("|" + aType + "|") > -1;
        }

        /// <summary>
        /// Asks for confirmation first; any answer other than No goes ahead. The same length rule
        /// as adding applies. For example, removing ".doc" from ".txt|.doc|.docx" gives
        /// "|.txt|.docx|", which is trimmed to ".txt|.docx".
        /// </summary>
        public void removeFileTypesLibrary(string sEntry)
        {
            DialogResult result = MessageBox.Show(
                "Are you sure you want to remove "
                + sEntry + " type from the extension library?"
                , "Remove Extension Types"
                , MessageBoxButtons.YesNo);
            if (result == DialogResult.No)
                return;

            sEntry = sEntry.Trim();
            string[] slist = sEntry.Split('|');

            foreach (string s in slist)
            {
                if (s.StartsWith(".") && s.Length > 3 && s.Length < 6)
                {
                    // Whole entries only, between separators: removing ".doc" leaves ".docx".
                    if (fileTypesLibrary_ != "" && fileTypesLibrary_ != null && hasFileType(fileTypesLibrary_, s))
                    {
                        fileTypesLibrary_ = ("|" + fileTypesLibrary_ + "|").Replace("|" + s + "|", "|").Trim('|');
                    }
                    // Collapses any doubled separator and drops a trailing one left by the
                    // removal.
                    if (fileTypesLibrary_.IndexOf("||") > -1)
                    {
                        fileTypesLibrary_ = fileTypesLibrary_.Replace("||", "|");
                    }
                    if (fileTypesLibrary_.EndsWith("|"))
                    {
                        fileTypesLibrary_ = fileTypesLibrary_.Remove(fileTypesLibrary_.Length - 1, 1);
                    }
                }
            }
        }
        public Hashtable GetWatchDirectories
        {
            get
            {
                return WatchDirectories_;
            }
        }
        public Hashtable GetWatchTypes
        {
            get
            {
                return WatchFileTypes_;
            }
        }
        /// <summary>
        /// An existing path keeps its first flag; checkWatchDirectory changes it.
        /// </summary>
        public void addWatchDirectory(string path, bool isChecked)
        {
            if (path == null || path == "")
                return;
            path = path.Trim();

            if (!WatchDirectories_.ContainsKey(path.ToLower()))
            {
                WatchDirectories_.Add(path.ToLower(), isChecked);
            }
        }
        /// <summary>
        /// Only updates directories already present; unknown paths are ignored.
        /// </summary>
        public void checkWatchDirectory(string path, bool isChecked)
        {
            path = path.Trim();
            if (WatchDirectories_.ContainsKey(path.ToLower()))
            {
                WatchDirectories_[path.ToLower()] = isChecked;
            }
        }
        /// <summary>
        /// Drops both the checked flag and the type list, so the two maps stay aligned.
        /// </summary>
        public void removeWatchDirectory(string path)
        {
            if (path == null || path == "")
                return;
            path = path.Trim();
            if (WatchDirectories_.ContainsKey(path.ToLower()))
            {
                WatchDirectories_.Remove(path.ToLower());
            }
            if (WatchFileTypes_.ContainsKey(path.ToLower()))
            {
                WatchFileTypes_.Remove(path.ToLower());
            }
        }
        /// <summary>
        /// aType may itself be a "|"-separated list, as loadSettingFromFile passes the whole Types
        /// string. A new path stores it unchanged. For an existing ".doc", adding ".txt" gives
        /// ".doc|.txt", and adding ".doc" leaves it as it is.
        /// </summary>
        public void addFileWatchType(string path, string aType)
        {
            if (path == null || path == "" || aType == null || aType == "")
                return;
            path = path.Trim();
            aType = aType.Trim();
            if (path == "" || path == null)
                return;
            if (WatchFileTypes_.ContainsKey(path.ToLower()))
            {
                string types = WatchFileTypes_[path.ToLower()].ToString();
                // An empty stored list takes aType directly; the whole-entry check below then
                // finds it, so it is not appended a second time.
                if (types == "" || types == null)
                {
                    types = aType.ToLower();
                }
                // Whole entries only, so ".do" is added next to ".doc".
                if (!hasFileType(types, aType.ToLower()))
                    types = types + "|" + aType.ToLower();
                WatchFileTypes_[path.ToLower()] = types;
            }
            else
            {
                WatchFileTypes_.Add(path.ToLower(), aType.ToLower());
            }
        }
        /// <summary>
        /// For example, removing ".doc" from ".doc|.docx" gives "|.docx|", and the trimming below
        /// leaves ".docx". A path with no entry is left alone.
        /// </summary>
        public void removeFileWatchType(string path, string aType)
        {
            if (path == null || path == "" || aType == null || aType == "")
                return;
            path = path.Trim();
            aType = aType.Trim();
            if (path == "" || path == null)
                return;
            if (WatchFileTypes_.ContainsKey(path.ToLower()))
            {
                string types = WatchFileTypes_[path.ToLower()].ToString();
                if (types == "" || types == null)
                {
                    types = aType;
                }
                // Lower-cased as when adding, and whole entries only, so removing ".doc" leaves
                // ".docx". Separators left at either end are trimmed.
                if (hasFileType(types, aType.ToLower()))
                {
                    types = ("|" + types + "|").Replace("|" + aType.ToLower() + "|", "|");
                }
                if (types.IndexOf("||") > -1)
                    types = types.Replace("||", "|");
                if (types.StartsWith("|"))
                    types = types.Remove(0, 1);
                if (types.EndsWith("|"))
                    types = types.Remove(types.Length - 1, 1);
                WatchFileTypes_[path.ToLower()] = types;
            }
        }
        /// <summary>
        /// Returns "" both for an unknown path and for a path with no types.
        /// </summary>
        public string getFileWatchType(string path)
        {
            if (path == null || path == "")
                return "";
            path = path.Trim();

            if (this.WatchFileTypes_.ContainsKey(path.ToLower()))
            {
                return (string)WatchFileTypes_[path.ToLower()];
            }
            return "";
        }
        /// <summary>
        /// Disposes the previous watchers first, so calling it again rebuilds the set. For example,
        /// with A checked and typed, B unchecked and C checked but untyped, the array has 3 slots,
        /// only slot 0 is filled, and 1 watcher remains. Returns false after any failure, with
        /// every watcher built so far disposed.
        /// </summary>
        public bool activateUserSetting()
        {
            bool ok = true;
            if (fileWatcher != null)
            {
                foreach (ObmeTor f1 in fileWatcher)
                {
                    if (f1 != null)
                    {
                        f1.Dispose();
                    }
                }
                if (fileWatcher != null)
                {
                    fileWatcher = null;
                }
            }
            // Sized for every directory, but only checked ones that also have a type entry get a
            // watcher; the empty slots are dropped after the loop, since callers index every slot.
            fileWatcher = new ObmeTor[WatchDirectories_.Count];
            try
            {
                IDictionaryEnumerator de = this.WatchDirectories_.GetEnumerator();
                int i = 0;
                while (de.MoveNext())
                {
                    if ((bool)de.Value == true)//是被勾选过
                    {
                        if (i < fileWatcher.Length)
                        {
                            if (this.GetWatchTypes.ContainsKey(((string)de.Key).ToLower()))
                            {
                                // Each new instance subscribes to the shared static timers and
                                // gets the current SQL type and account.
                                fileWatcher[i] = new ObmeTor(this.SQLType, this.SQLAccount);
                                fileWatcher[i].watchPath = (string)de.Key;
                                fileWatcher[i].fileWatchType = (string)GetWatchTypes[((string)de.Key).ToLower()];
                                // Throws if the directory does not exist, which sends control to
                                // the catch below.
                                fileWatcher[i].config();
                            }
                        }
                        i++;
                    }
                }
                fileWatcher = Array.FindAll(fileWatcher, delegate(ObmeTor w) { return w != null; });
            }
            catch
            {
                // Disposes the watchers built before the failure and leaves fileWatcher null.
                if (fileWatcher != null)
                {
                    foreach (ObmeTor f1 in fileWatcher)
                    {
                        if (f1 != null)
                        {
                            f1.Dispose();
                        }
                    }
                    if (fileWatcher != null)
                    {
                        fileWatcher = null;
                    }

                }
                ok = false;
            }
            if (ok)
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// Returns false, after showing the error, only if disposing throws.
        /// </summary>
        public bool deactivateUserSetting()
        {
            try
            {
                if (fileWatcher != null)
                {
                    foreach (ObmeTor f1 in fileWatcher)
                    {
                        if (f1 != null)
                        {
                            f1.Dispose();
                        }
                    }
                    if (fileWatcher != null)
                    {
                        fileWatcher = null;
                    }

                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
                return false;
            }
            return true;
        }
        /// <summary>
        /// Personal is watched with the full default list and Favorites with ".url" only. The SQL
        /// type is reset, but the account and search fields keep their values.
        /// </summary>
        public void setToDefault()
        {
            fileTypesLibrary_ = ObmeTor.DefaultFileTypes;
            WatchDirectories_.Clear();
            WatchDirectories_.Add(Environment.GetFolderPath(Environment.SpecialFolder.Personal).ToLower(), true);
            WatchDirectories_.Add(Environment.GetFolderPath(Environment.SpecialFolder.Favorites).ToLower(), true);
            WatchFileTypes_.Clear();
            WatchFileTypes_.Add(Environment.GetFolderPath(Environment.SpecialFolder.Personal).ToLower(), ObmeTor.DefaultFileTypes);
            WatchFileTypes_.Add(Environment.GetFolderPath(Environment.SpecialFolder.Favorites).ToLower(), ".url");
            SQLType = "sql2000";
        }
        /// <summary>
        /// Only directories that have a types entry are written, so a directory without one is gone
        /// after a reload. Save failures are logged, not thrown.
        /// </summary>
        public void saveSettingToFile(string configPath)
        {
            XmlDocument doc = new XmlDocument();

            XmlDeclaration xmlDeclaration = doc.CreateXmlDeclaration("1.0", "utf-8", null);
            doc.InsertBefore(xmlDeclaration, doc.DocumentElement);

            XmlElement sqlElement = doc.CreateElement("SQL");
            sqlElement.SetAttribute("SQLType", this.SQLType);
            sqlElement.SetAttribute("SQLType_Search", this.SQLType_search);
            sqlElement.SetAttribute("SQLAccount", this.SQLAccount);
            sqlElement.SetAttribute("SQLAccount_search", this.SQLAccount_search);
            sqlElement.SetAttribute("Host", System.Environment.MachineName);

            XmlElement fileWatcherElement = doc.CreateElement("Watcher");
            fileWatcherElement.SetAttribute("FileLibrary", getFileTypesLibrary);
            IDictionaryEnumerator de = this.GetWatchTypes.GetEnumerator();
            while (de.MoveNext())
            {
                Hashtable ht = this.GetWatchDirectories;
                if (ht.ContainsKey(de.Key.ToString().ToLower()))
                {
                    XmlElement item = doc.CreateElement("Folder");
                    item.SetAttribute("Path", de.Key.ToString());
                    item.SetAttribute("Types", de.Value.ToString());
                    if ((bool)ht[de.Key.ToString().ToLower()])
                    {
                        item.SetAttribute("Checked", "true");
                    }
                    else
                    {
                        item.SetAttribute("Checked", "false");
                    }

                    fileWatcherElement.AppendChild(item);
                }
            }
            // Attached after the loop, so the SQL root and the library are written even when there
            // are no type entries.
            sqlElement.AppendChild(fileWatcherElement);
            doc.AppendChild(sqlElement);

            try
            {
                if (!Directory.Exists(Path.GetDirectoryName(configPath)))
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(configPath));
                }
                doc.Save(configPath);
            }
            catch (Exception ex)
            {
                ConfigExe.Logger.LogPath = Form1.LogFileName;
                ConfigExe.Logger.Instance.Write(
                ConfigExe.LogEventType.SingleError,
                "UserSetting.saveToConfig: " + ex.Message);
            }
        }
        private string cleanupAccountName(string account_)
        {
            int i = account_.IndexOf("(");
            if (i > 0)
            {
                account_ = account_.Substring(0, i).Trim();
            }
            return account_;
        }
        /// <summary>
        /// Load errors are not caught here and reach the caller. The file's FileLibrary replaces
        /// the shared library, lower-cased.
        /// </summary>
        public void loadSettingFromFile(string configPath)
        {
            if (File.Exists(configPath) == false)
            {
                return;
            }
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.Load(configPath);
            XmlNode sqlNode = doc.SelectSingleNode("SQL");
            if (sqlNode != null)
            {
                if (sqlNode.Attributes["SQLAccount"] != null)
                {
                    this.SQLAccount = sqlNode.Attributes["SQLAccount"].Value;
                }
                if (sqlNode.Attributes["SQLAccount_search"] != null)
                {
                    this.SQLAccount_search = sqlNode.Attributes["SQLAccount_search"].Value;
                }
                if (sqlNode.Attributes["SQLType"] != null)
                {
                    this.SQLType = sqlNode.Attributes["SQLType"].Value;
                }
                if (sqlNode.Attributes["SQLType_Search"] != null)
                {
                    this.SQLType_search = sqlNode.Attributes["SQLType_Search"].Value;
                }
            }
            if (doc.SelectSingleNode("SQL/Watcher") != null)
            {
                // A Watcher element must carry FileLibrary; otherwise the indexer returns null and
                // this line throws.
                fileTypesLibrary_ = doc.SelectSingleNode("SQL/Watcher").Attributes["FileLibrary"].Value.ToLower();
            }

            // Cleared even when the file lists no folders, which leaves no watched directories
            // rather than the defaults.
            this.WatchDirectories_.Clear();
            this.WatchFileTypes_.Clear();

            XmlNodeList ens = doc.SelectNodes("SQL/Watcher/Folder");
            if (ens != null)
            {
                bool isChecked = true;
                foreach (XmlNode n in ens)
                {
                    // A missing Checked attribute means checked; any value other than "true" means
                    // unchecked.
                    isChecked = true;
                    if (n.Attributes["Checked"] != null)
                    {
                        if (n.Attributes["Checked"].Value.ToLower() == "true")
                        {
                            isChecked = true;
                        }
                        else
                        {
                            isChecked = false;
                        }
                    }
                    if (n.Attributes["Path"] != null)
                    {
                        this.addWatchDirectory(n.Attributes["Path"].Value, isChecked);
                    }
                    if (n.Attributes["Path"] != null && n.Attributes["Types"] != null)
                    {
                        // The whole Types list is passed in one call; addFileWatchType stores it
                        // as given because the path is new.
                        this.addFileWatchType(n.Attributes["Path"].Value.ToLower(), n.Attributes["Types"].Value.ToLower());
                    }
                }
            }
        }
    }
}
