using System.Windows.Forms;
using System.Threading;

namespace RALVAVAN.WindowsImporter
{
    /// <summary>
    /// Sets the static state of UploadToRalvavan and runs Send on the calling thread. Every setting
    /// is shared by all uploads.
    /// </summary>
    class Upload
    {
        private string xmlfile = "";
        private string engineType = "";
        private string account = "";


        public Upload(string xmlfile_, string engineType_, string account_, System.Threading.ManualResetEvent eventStop, System.Threading.ManualResetEvent eventStopped)
        {
            xmlfile = xmlfile_;
            engineType = engineType_;
            account = account_;

            MagicFolderCreator.UploadToRalvavan.StopUploading = eventStop;
            MagicFolderCreator.UploadToRalvavan.UploadingHasStopped = eventStopped;

        }

        /// <summary>
        /// Thread entry point. It returns when Send returns.
        /// </summary>
        public void Run()
        {
            MagicFolderCreator.UploadToRalvavan.Send(xmlfile, engineType, account);
        }

        public void FolderOnly(bool Yes)
        {
            // This is static, so it also applies to any later upload.
            MagicFolderCreator.UploadToRalvavan.uploadFoldersOnly = Yes;
        }

    }
}
