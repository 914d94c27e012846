using System;
using System.IO;
using System.Threading;
using System.Xml;

namespace FileExtractor
{
    /// <summary>
    /// Counts so far, raised after each folder while the scan runs.
    /// </summary>
    public class FileExtractorProcessingEventArgs : EventArgs
    {
        public uint FilesProcessed;
        public uint FoldersProcessed;
    }

    /// <summary>
    /// Raised once at the end of a scan, also after a stop; XMLFilename is the report written so far.
    /// </summary>
    public class FileExtractorEventArgs : EventArgs
    {
        public uint FoldersProcessed;
        public uint FilesProcessed;
        public string XMLFilename;
    }

    /// <summary>
    /// Walks a folder tree into the XML report that MagicFolderCreator.UploadToRalvavan.Send reads:
    /// &lt;magicfolders&gt; with one &lt;folder&gt; per folder, holding its &lt;path name="..."&gt;, one &lt;topic&gt;
    /// per folder name from the scanned folder down to it, and (unless ExtractFoldersOnly) a &lt;file&gt;
    /// per file of its own, named relative to it.
    /// </summary>
    public class FileExtractor
    {
        public delegate void ExtractProcessingEventHandler(object sender, FileExtractorProcessingEventArgs args);
        public delegate void ExtractCompletedEventHandler(object sender, FileExtractorEventArgs args);

        public event ExtractProcessingEventHandler Extracting;
        public event ExtractCompletedEventHandler ExtractCompleted;

        public static ManualResetEvent StopUploading;
        public static ManualResetEvent UploadingHasStopped;
        public static bool ExtractFoldersOnly = true;

        private uint folders;
        private uint files;

        public FileExtractor()
        {
        }

        /// <summary>
        /// Scans folder into a new report in outDir (made when missing) and returns its path.
        /// </summary>
        public string Extract(string folder, string outDir)
        {
            folder = folder.Replace('\\', Path.DirectorySeparatorChar);
            outDir = outDir.Replace('\\', Path.DirectorySeparatorChar);
            Directory.CreateDirectory(outDir);
            string name = Path.GetFileName(folder.TrimEnd(Path.DirectorySeparatorChar));
            string xmlFile = Path.Combine(outDir, (name == "" ? "root" : name) + "_" + DateTime.Now.ToString("yyyyMMddHHmmss") + ".xml");
            folders = 0;
            files = 0;
            bool stopped;
            using (XmlTextWriter writer = new XmlTextWriter(xmlFile, System.Text.Encoding.UTF8))
            {
                writer.Formatting = Formatting.Indented;
                writer.WriteStartElement("magicfolders");
                stopped = !ExtractFolder(writer, folder, new string[0]);
                writer.WriteEndElement();
            }
            if (stopped && UploadingHasStopped != null)
            {
                UploadingHasStopped.Set();
            }
            if (ExtractCompleted != null)
            {
                FileExtractorEventArgs args = new FileExtractorEventArgs();
                args.FoldersProcessed = folders;
                args.FilesProcessed = files;
                args.XMLFilename = xmlFile;
                ExtractCompleted(this, args);
            }
            return xmlFile;
        }

        /// <summary>
        /// Writes this folder and then its sub-folders; false once a stop is signalled.
        /// </summary>
        private bool ExtractFolder(XmlTextWriter writer, string path, string[] parentTopics)
        {
            if (StopUploading != null && StopUploading.WaitOne(0, false))
            {
                return false;
            }
            string name = Path.GetFileName(path.TrimEnd(Path.DirectorySeparatorChar));
            string[] topics = new string[parentTopics.Length + 1];
            parentTopics.CopyTo(topics, 0);
            topics[parentTopics.Length] = (name == "") ? path : name;

            string[] subFolders;
            string[] folderFiles = new string[0];
            try
            {
                subFolders = Directory.GetDirectories(path);
                if (!ExtractFoldersOnly)
                {
                    folderFiles = Directory.GetFiles(path);
                }
            }
            catch (UnauthorizedAccessException)
            {
                return true;
            }
            catch (IOException)
            {
                return true;
            }
            Array.Sort(subFolders, StringComparer.OrdinalIgnoreCase);
            Array.Sort(folderFiles, StringComparer.OrdinalIgnoreCase);

            writer.WriteStartElement("folder");
            writer.WriteStartElement("path");
            writer.WriteAttributeString("name", topics[parentTopics.Length]);
            writer.WriteString(path);
            writer.WriteEndElement();
            foreach (string topic in topics)
            {
                writer.WriteElementString("topic", topic);
            }
            foreach (string file in folderFiles)
            {
                writer.WriteElementString("file", Path.GetFileName(file));
            }
            writer.WriteEndElement();
            folders++;
            files += (uint)folderFiles.Length;

            if (Extracting != null)
            {
                FileExtractorProcessingEventArgs args = new FileExtractorProcessingEventArgs();
                args.FilesProcessed = files;
                args.FoldersProcessed = folders;
                Extracting(this, args);
            }

            foreach (string sub in subFolders)
            {
                if ((File.GetAttributes(sub) & FileAttributes.ReparsePoint) != 0)
                {
                    continue;
                }
                if (!ExtractFolder(writer, sub, topics))
                {
                    return false;
                }
            }
            return true;
        }
    }
}
