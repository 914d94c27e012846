using System;
using System.Collections.Generic;
using System.IO;

namespace ObmeTor
{
    /// <summary>
    /// One file or folder event of the history and of the upload queue.
    /// Event codes: 1 update (or enrolled rename), 2 delete, 3 create, 4 shortcut, 5 rename, 6 change.
    /// </summary>
    public class EnrollFiles
    {
        public string path;
        public string oldPath;
        public DateTime time;
        public int eventType;

        public EnrollFiles()
        {
        }

        /// <summary>
        /// Hash of the lower-cased folder of path, the key the folder list selects by.
        /// </summary>
        public int folderHash
        {
            get
            {
                string folder = (path == null || path == "") ? null : Path.GetDirectoryName(path);
                return folder == null ? 0 : folder.ToLower().GetHashCode();
            }
        }
    }

    /// <summary>
    /// The name of an event code, as written to the history file and shown in the Event column.
    /// </summary>
    public class EventTypeS
    {
        private static string[] names = new string[] { "Unknown", "Update", "Delete", "Create", "Shortcut", "Rename", "Change" };
        private int type_ = 0;

        public EventTypeS()
        {
        }

        public EventTypeS(int type)
        {
            type_ = type;
        }

        public int StringToInt(string name)
        {
            for (int i = 0; i < names.Length; i++)
            {
                if (string.Compare(names[i], name, true) == 0)
                {
                    type_ = i;
                    return i;
                }
            }
            type_ = 0;
            return 0;
        }

        public override string ToString()
        {
            return (type_ > 0 && type_ < names.Length) ? names[type_] : names[0];
        }
    }

    public enum EnrollFilesCompareField
    {
        time
    }

    /// <summary>
    /// Drops repeated events (same path, old path and event code; the newest is kept) and sorts the
    /// rest. The given list is left as it is: a new list is returned.
    /// </summary>
    public class RemoveRepeatingEvents
    {
        public List<EnrollFiles> cleanUpAndSort(List<EnrollFiles> list, EnrollFilesCompareField field, bool ascending)
        {
            if (list == null)
            {
                return null;
            }
            Dictionary<string, EnrollFiles> newest = new Dictionary<string, EnrollFiles>();
            foreach (EnrollFiles ef in list.ToArray())
            {
                if (ef == null || ef.path == null)
                {
                    continue;
                }
                string key = ef.eventType + "|" + ef.path.ToLower() + "|" + (ef.oldPath == null ? "" : ef.oldPath.ToLower());
                EnrollFiles seen;
                if (!newest.TryGetValue(key, out seen) || seen.time <= ef.time)
                {
                    newest[key] = ef;
                }
            }
            List<EnrollFiles> result = new List<EnrollFiles>(newest.Values);
            result.Sort(delegate(EnrollFiles a, EnrollFiles b)
            {
                int c = 0;
                switch (field)
                {
                    case EnrollFilesCompareField.time:
                        c = a.time.CompareTo(b.time);
                        break;
                }
                return ascending ? c : -c;
            });
            return result;
        }
    }
}
