using System;
using System.IO;

namespace RALVAVAN.WindowsImporter
{
    /// <summary>
    /// Under Mono a named Mutex is seen by its own process only, so Main's mutex lets every copy run.
    /// There the same name is also taken as a lock on a file in the temp folder, held until the process
    /// ends; on Windows the mutex alone decides.
    /// </summary>
    static class NamedMutexLock
    {
        private static FileStream lockFile;

        public static bool Take(string mutexName)
        {
            if (Type.GetType("Mono.Runtime") == null)
            {
                return true;
            }
            try
            {
                lockFile = new FileStream(Path.Combine(Path.GetTempPath(), mutexName + ".lock"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite);
                lockFile.Lock(0, 1);
                return true;
            }
            catch (IOException)
            {
                return false;
            }
        }
    }
}
