using ValvoVex.DMZ.Core;
using static ValvoVex.DMZ.Core.FileUtility;

namespace LocalFsToAzureBlobs.Configuration
{
    // Manages the current runtime environment
    internal class Config
    {
        /// <summary>
        /// Starts as the server's configured files base directory; only this single path is
        /// converted.
        /// </summary>
        public string BaseFilesPath { get; set; } // Only supporting base path, not org-specific
        public string BaseFilesPathUsername { get; set; } // Only applies to SMB path
        public string BaseFilesPathPassword { get; set; } // Only applies to SMB path
        /// <summary>
        /// Evaluated on every read, so changing BaseFilesPath changes whether a share gets mounted.
        /// </summary>
        public bool BaseFilesPathIsLocal => IsLocal(BaseFilesPath); // Paths are considered local by default.  If not local, we need to mount if using Azure

        public string AzureAccountName { get; set; }
        public string AzureAccountKey { get; set; }
        public string AzureContainer { get; set; }

        public Config()
        {
            // Server settings are read when Config is constructed, so later changes on the server
            // are not picked up.
            this.BaseFilesPath = SystemSettings.FilesBaseDir;
            this.BaseFilesPathUsername = SystemSettings.FilesBaseDirUsername;
            this.BaseFilesPathPassword = SystemSettings.FilesBaseDirPassword;
        }
    }
}
