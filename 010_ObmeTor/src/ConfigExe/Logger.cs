/*
 * Appends timestamped lines to the file at LogPath through one shared Logger instance. Set LogPath
 * first: with the empty default every write fails, and the catch below drops that failure
 * silently.
 */
using System;
using System.IO;

namespace ConfigExe
{
    public enum LogEventType
    {
        SingleError
    }

    /// <summary>
    /// Appends dated lines to the file at LogPath.
    /// </summary>
    public class Logger
    {
        private static Logger instance = new Logger();
        private static string logPath = "";

        public static string LogPath
        {
            get { return logPath; }
            set { logPath = value; }
        }

        public static Logger Instance
        {
            get { return instance; }
        }

        public void Write(LogEventType type, string message)
        {
            // Locking the shared instance makes concurrent writers append whole lines one after
            // another.
            lock (this)
            {
                try
                {
                    File.AppendAllText(logPath, "[" + DateTime.Now.ToString() + "] " + type.ToString() + ": " + message + Environment.NewLine);
                }
                catch
                {
                }
            }
        }
    }
}
