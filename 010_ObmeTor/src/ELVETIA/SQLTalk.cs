/*
 * Forwards file-watcher events and searches to an account's magic folders. upLoadMagicFolders cuts
 * a batch into consecutive runs of one kind and hands each run to upLoad. For creates and updates,
 * upLoad groups the files by directory and saves each group under the given account; deletes and
 * renames are applied to every account that getAccountList returns. Each call opens a fresh
 * MagicFolder_2in1, so no state carries over between calls.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using Ralvavan.SQL;
using ObmeTor;

namespace ELVETIA
{
    /// <summary>
    /// File Sync's calls into an account's magic folders (006 MagicFolder_2in1). Engine names are
    /// Names.sqlTypesToString values; an account may still carry its "(...)" suffix.
    /// </summary>
    public class SQLTalk
    {
        private static string sqlType_ = null;
        private static string account_ = null;

        /// <summary>
        /// The engine and account the watchers currently sync to.
        /// </summary>
        public static void setUpAccount(string sqlType, string account)
        {
            sqlType_ = sqlType;
            account_ = account;
        }

        private static MagicFolder_2in1.MagicFolder_2in1 open(string sqlType, string account)
        {
            return new MagicFolder_2in1.MagicFolder_2in1(Names.stringToSqlTypes(sqlType), account);
        }

        /// <summary>
        /// Sends a batch of file events, in their order: create and update (codes 3 and 1) go to the
        /// given account, each file filed with its folder under a magic folder named after that
        /// folder; delete and rename (2 and 5) go to every account of the engine.
        /// </summary>
        public static void upLoadMagicFolders(string sqlType, string account, List<EnrollFiles> files)
        {
            // An engine name that maps to sqlTypes.none ends the call before anything is opened.
            if (files == null || sqlType == null || Names.stringToSqlTypes(sqlType) == sqlTypes.none)
            {
                return;
            }
            List<EnrollFiles> run = new List<EnrollFiles>();
            int runKind = 0;
            foreach (EnrollFiles ef in files)
            {
                if (ef == null || ef.path == null)
                {
                    continue;
                }
                // Codes 1 and 3 merge into kind 1, so updates and creates share a run. Any code
                // other than 1, 2, 3 or 5 is dropped.
                int kind = (ef.eventType == 1 || ef.eventType == 3) ? 1 : ef.eventType;
                if (kind != 1 && kind != 2 && kind != 5)
                {
                    continue;
                }
                // A run is flushed whenever the kind changes, which keeps the order of events.
                // Codes 3, 1, 2, 3 give three upLoad calls: create [3, 1], delete [2], create [3].
                if (kind != runKind && run.Count > 0)
                {
                    upLoad(sqlType, account, runKind, run);
                    run.Clear();
                }
                runKind = kind;
                run.Add(ef);
            }
            if (run.Count > 0)
            {
                upLoad(sqlType, account, runKind, run);
            }
        }

        private static void upLoad(string sqlType, string account, int kind, List<EnrollFiles> run)
        {
            if (kind == 1)
            {
                Dictionary<string, List<string>> byFolder = new Dictionary<string, List<string>>();
                foreach (EnrollFiles ef in run)
                {
                    // GetDirectoryName returns null for a root path, so such an entry is skipped.
                    string folder = Path.GetDirectoryName(ef.path);
                    if (folder == null)
                    {
                        continue;
                    }
                    if (!byFolder.ContainsKey(folder))
                    {
                        byFolder.Add(folder, new List<string>());
                    }
                    byFolder[folder].Add(ef.path);
                }
                foreach (KeyValuePair<string, List<string>> f in byFolder)
                {
                    // A fresh instance per directory keeps each save to that directory's one topic
                    // and its own paths.
                    MagicFolder_2in1.MagicFolder_2in1 mf = open(sqlType, account);
                    // The topic is the directory's last name: /home/ann/docs/a.txt gives folder
                    // /home/ann/docs and topic "docs". A root such as C:\ has an empty name, so
                    // the full path becomes the topic.
                    string topic = Path.GetFileName(f.Key);
                    mf.addTopic(topic == "" ? f.Key : topic);
                    mf.Save();
                    // The directory itself is added before its files.
                    mf.AddUri(f.Key);
                    foreach (string path in f.Value)
                    {
                        mf.AddUri(path);
                    }
                    mf.SaveUriToDatabase();
                }
                return;
            }
            // Deletes and renames go to every account of the engine, not only the given one. A
            // null list means there is nothing to do.
            ArrayList accounts = MagicFolder_2in1.MagicFolder_2in1.getAccountList(sqlType);
            if (accounts == null)
            {
                return;
            }
            foreach (string acct in accounts)
            {
                // A failure in one account is swallowed, so the remaining accounts are still
                // processed.
                try
                {
                    MagicFolder_2in1.MagicFolder_2in1 mf = open(sqlType, acct);
                    foreach (EnrollFiles ef in run)
                    {
                        if (kind == 2)
                        {
                            mf.AddUri(ef.path);
                        }
                        else
                        {
                            // A rename passes the new path, its file name as title, and the old
                            // path.
                            mf.AddUri(ef.path, Path.GetFileName(ef.path), ef.oldPath);
                        }
                    }
                    if (kind == 2)
                    {
                        mf.WipeUriFromDatabase();
                    }
                    else
                    {
                        mf.RenameUriToDatabase(false, null, null);
                    }
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Moves the stored paths of oldFolder, and of everything filed below it, to newFolder.
        /// Progress (0-100) and cancel go through the worker.
        /// </summary>
        public static void ReplaceFilesFolder(string sqlType, string account, string oldFolder, string newFolder, BackgroundWorker worker, DoWorkEventArgs e)
        {
            // Trailing separators are trimmed so that "C:\docs\" and "C:\docs" name the same
            // folder. Trimming also matters for the title: GetFileName of "C:\new\" would be
            // empty.
            string from = oldFolder.TrimEnd('\\', '/');
            string to = newFolder.TrimEnd('\\', '/');
            MagicFolder_2in1.MagicFolder_2in1 mf = open(sqlType, account);
            mf.AddUri(to, Path.GetFileName(to), from);
            mf.RenameUriToDatabase(false, worker, e);
            // The final 100 is reported only when a worker and event args were given and the job
            // was not cancelled.
            if (worker != null && e != null && !e.Cancel)
            {
                worker.ReportProgress(100);
            }
        }

        /// <summary>
        /// Each search opens its own instance. In the tests, a search returns null when it is given
        /// no worker.
        /// </summary>
        public static ArrayList SearchMagicFiles(string text, string sqlType, string account, BackgroundWorker worker, DoWorkEventArgs e)
        {
            return open(sqlType, account).SearchFilesInDatabase(text, worker, e);
        }

        public static ArrayList SearchMagicWeb(string text, string sqlType, string account, BackgroundWorker worker, DoWorkEventArgs e)
        {
            return open(sqlType, account).SearchWebInDatabase(text, worker, e);
        }

        public static ArrayList SearchMagicFolders(string text, string sqlType, string account, BackgroundWorker worker, DoWorkEventArgs e)
        {
            return open(sqlType, account).SearchFoldersInDatabase(text, worker, e);
        }
    }
}
