/*
 * Moves the data and sh files of a local or mounted file store into Azure Blob Storage and then
 * switches the system's registry configuration to the blob file system. A caller constructs the
 * service, which checks the installed version, and fills Config. It then calls InitializeFsAccess
 * and InitializeAzureAccess, which both feed the one shared configuration provider, and finally
 * calls DoConversion. The run stops services, copies every file, checks that each exists in the
 * container, writes registry values and restarts services. Each step raises stage, status and
 * progress events.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using LocalFsToAzureBlobs.Configuration;
using LocalFsToAzureBlobs.Events;
using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.FileSystem.Azure;
using ValvoVex.DMZ.Core.FileSystem.Local;
using ValvoVex.DMZ.Core.Win32;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;

namespace LocalFsToAzureBlobs.Conversion
{
    // Manages local storage and cloud storage file systems and contains conversion logic
    internal class ConversionService
    {
        /// <summary>
        /// Minimum installed version accepted by CheckVersionCompatibility; it is also passed into
        /// the exception when the check fails.
        /// </summary>
        public const string MINDMZVERSION = "13.0.0";
        public const string MINDMZMARKETINGVERSION = "ValvoVex Transfer 2021";

        private readonly ILogger _logger;
        private readonly ManualConfigurationProvider _configProvider;
        private IFileSystem _localFs;
        private IFileSystem _azureFs;

        /// <summary>
        /// One args instance per bar; Increment methods mutate the same object and raise it again,
        /// so a handler keeping the reference sees later values.
        /// </summary>
        private ProgressChangeEventArgs _conversionProgress;
        private ProgressChangeEventArgs _actionProgress;
        /// <summary>
        /// Counts verification misses; it is never reset, so a second DoConversion on the same
        /// instance would start from the earlier count.
        /// </summary>
        private int _verifyErrors;

        public Config Config { get; private set; }
        public ConversionStage Stage { get; private set; }
        public string Status { get; private set; }

        public event EventHandler<StageChangeEventArgs> StageChangeEvent;
        public event EventHandler<StatusChangeEventArgs> StatusChangeEvent;
        public event EventHandler<ProgressChangeEventArgs> ConversionProgressChangeEvent;
        public event EventHandler<ProgressChangeEventArgs> ActionProgressChangeEvent;

        public ConversionService(ILogger Logger)
        {
            _logger = Logger;
            _configProvider = new ManualConfigurationProvider();

            // Runs before Config is assigned, so a version failure throws out of the constructor
            // and no service instance is produced.
            CheckVersionCompatibility();
            Config = new Config();
        }

        public void InitializeFsAccess()
        {
            // A network share is mounted with the configured credentials before the factory sees
            // the path; FinalizeConversion unmounts it.
            if (!Config.BaseFilesPathIsLocal)
                MountUtility.MountShare(Config.BaseFilesPath, Config.BaseFilesPathUsername, Config.BaseFilesPathPassword);

            var dmzFilesSettings = new DmzFilesSettings
            {
                FilesBaseDir = Config.BaseFilesPath
            };
            // The settings must be placed in the provider before the factory is built, because the
            // factory reads its configuration from that provider.
            _configProvider.SetConfiguration(dmzFilesSettings);
            var localFsFactory = new LocalFileSystemFactory(_logger, _configProvider);
            _localFs = localFsFactory.Create();
        }

        public void InitializeAzureAccess()
        {
            // MaxBlockBytes 26214400 is 25 MiB (25 × 1048576).
            var azureBlobSettings = new AzureBlobSettings
            {
                Account = this.Config.AzureAccountName,
                Key = this.Config.AzureAccountKey,
                Container = this.Config.AzureContainer,
                MaxBlockBytes = 26214400, // Standard value in ValvoVex Transfer installations
                IsEnabled = true
            };
            _configProvider.SetConfiguration(azureBlobSettings);
            var azureFsFactory = new AzureFileSystemFactory(_logger, _configProvider);
            _azureFs = azureFsFactory.Create();
        }

        /// <summary>
        /// Requires both Initialize methods first, since _localFs and _azureFs are only assigned
        /// there; the finally block unmounts the share whether the work succeeds or throws.
        /// </summary>
        public void DoConversion()
        {
            try
            {
                this.DoConversionWork();
            }
            finally
            {
                this.FinalizeConversion();
            }
        }

        // Checks system version compatibility
        private void CheckVersionCompatibility()
        {
            // An empty version list throws MissingVersionException before the minimum-version
            // comparison is attempted.
            if (VersionUtility.QueryDMZVersions().Count == 0)
            {
                throw new Exceptions.MissingVersionException();
            }
            // Don't allow this to run on an old ValvoVex Transfer version
            if (!VersionUtility.IsDMZVersionAtLeast(MINDMZVERSION))
            {
                throw new Exceptions.UnsupportedVersionException(MINDMZVERSION);
            }
        }

        // Performs the work of the actual conversion
        private void DoConversionWork()
        {
            this.OnStageChange(ConversionStage.Start);
            this.OnStatusChange("Listing file store objects to convert");

            // Get list of files to convert
            var localFiles = _localFs.ListFiles(FolderPath.Root).Where(f => f is DataFilePath || f is ShFilePath).ToList();
            // Only DataFilePath and ShFilePath entries under the root are kept; this list drives
            // the copy, the verification and the action bar maximum.
            _logger.LogMessage(LogLev.Debug, $"Found {localFiles.Count} files to convert");

            // 5 progress units: stop svcs, start svcs, update registry, and (2x) final progress bars
            int progressMax = 5;
            // Resetting first matters: the Increment methods dereference the fields, which are
            // null until a Reset has run.
            this.ResetConversionProgress(progressMax);
            this.ResetActionProgress(1);

            // Stop ValvoVex Transfer services
            this.OnStageChange(ConversionStage.StopSvcs);
            this.OnStatusChange("Stopping ValvoVex Transfer services");
            // Services are restarted if the copy or verification throws, before the registry is
            // touched.
            DMZManagementUtility.StopDMZ(false);
            this.IncrementActionProgress();
            this.IncrementConversionProgress();

            try
            {
                // Perform the actual file copies
                this.ResetActionProgress(localFiles.Count);
                // With 3 files the action bar is reset to max 3 and raises progress 0, 1, 2, 3 as
                // each copy completes.
                this.OnStageChange(ConversionStage.Copy);
                foreach (var localFile in localFiles)
                {
                    this.OnStatusChange($"Copying file {localFile} to Azure Blob Storage");
                    using (var readStream = _localFs.OpenRead(localFile))
                    using (var writeStream = _azureFs.OpenWrite(localFile))
                    {
                        // Copies in 1048576-byte (1 MiB) chunks; disposing the write stream at the
                        // end of the using block ends that file's upload.
                        readStream.CopyTo(writeStream, 1048576);
                    }
                    this.IncrementActionProgress();
                }

                // Now do verification for each local file (just existence check)
                this.ResetActionProgress(localFiles.Count);
                this.OnStageChange(ConversionStage.Verify);
                // The container is listed once after all copies, and each local file is then
                // searched in this in-memory list.
                var azureFiles = _azureFs.ListFiles(FolderPath.Root).ToList();
                _logger.LogMessage(LogLev.Debug, $"Found {azureFiles.Count} files on Azure Blob Storage following conversion");
                foreach (var localFile in localFiles)
                {
                    // A match needs the same file name and both folders to be OrgFolder instances
                    // with equal OrgId; see IsSameOrgFolder.
                    this.OnStatusChange($"Verifying file {localFile} exists in Azure Blob Storage");
                    // Having it exist will suffice for us, though may need to go deeper in the future
                    if (!azureFiles.Exists(azFile => (IsSameOrgFolder(azFile.Folder, localFile.Folder) && azFile.FileName == localFile.FileName)))
                    {
                        _logger.LogMessage(LogLev.Error, $"ERROR: Could not find file '{localFile}' in Azure Blob Storage.");
                        _verifyErrors++;
                    }
                    this.IncrementActionProgress();
                }
                this.IncrementConversionProgress();
                // A miss does not stop the loop, so all files are checked and the count is
                // reported in one exception, which the catch below also handles.
                if (_verifyErrors > 0)
                {
                    throw new ApplicationException($"Error verifying {_verifyErrors} of {localFiles.Count} files on Azure Blob Storage.");
                }
            }
            catch
            {
                // The status is left at the failed step, which the finish page reports.
                DMZManagementUtility.StartDMZ(false);
                // The rethrow keeps the original exception for the caller, and the registry steps
                // below never run on this path.
                throw;
            }

            // Modify the registry keys
            this.ResetActionProgress(1);
            this.OnStageChange(ConversionStage.Registry);
            // The filesystem type switch and the three blob settings are written only after every
            // file has been found in the container.
            RegUtility.SetSILRegValue("FilesystemType", FilesystemTypes.AzureBlockBlob.ToString());
            RegUtility.SetSILRegValue("FSAzureBlockBlob", "Account", Config.AzureAccountName);
            // Only the account key is stored in encrypted form; account name and container are
            // written as plain text.
            RegUtility.SetSILRegValue("FSAzureBlockBlob", "Key", this.EncryptString(Config.AzureAccountKey));
            RegUtility.SetSILRegValue("FSAzureBlockBlob", "Container", Config.AzureContainer);
            this.IncrementActionProgress();
            this.IncrementConversionProgress();

            // Start ValvoVex services
            this.ResetActionProgress(1);
            this.OnStageChange(ConversionStage.StartSvcs);
            this.OnStatusChange("Starting ValvoVex Transfer services");
            // Services are restarted only now, so they come back reading the new registry values.
            DMZManagementUtility.StartDMZ(false);
            this.IncrementActionProgress();
            this.IncrementConversionProgress();

            // Confirm complete
            this.OnStageChange(ConversionStage.Complete);
            this.OnStatusChange("Conversion complete");
        }

        // Encrypt an input string
        private string EncryptString(string plainText)
        {
            // First need to ServiceInternalCrypto key
            string cryptKey = CGKI.GKIS(3960369033076850811L, 3433965075738782673L, 2154737929165505311L, 8884162516603350226L, 2009012712797093812L);
            // The key returned by the call above is passed with the plain text to
            // EncryptUtility.Encrypt, and the result is what the registry stores.
            return EncryptUtility.Encrypt(plainText, cryptKey);
        }

        // Finalizes the conversion procedure
        private void FinalizeConversion()
        {
            // Mirrors the mount in InitializeFsAccess, using the same BaseFilesPathIsLocal test so
            // that only a mounted share is unmounted.
            if (!Config.BaseFilesPathIsLocal)
                MountUtility.UnmountShare(Config.BaseFilesPath);
        }

        // We've switched stages
        private void OnStageChange(ConversionStage NewStage)
        {
            this.Stage = NewStage;
            // Stage is set before the event fires, so handlers that read Stage see the new value.
            this.StageChangeEvent?.Invoke(this, new StageChangeEventArgs(NewStage));
        }

        // Our status has changed
        private void OnStatusChange(string NewStatus)
        {
            this.Status = NewStatus;
            // Each status change is also logged at Information level, which gives the log a
            // step-by-step trace of the run.
            _logger.LogMessage(LogLev.Information, NewStatus);
            this.StatusChangeEvent?.Invoke(this, new StatusChangeEventArgs(NewStatus));
        }

        // Conversion progress bar operations
        private void ResetConversionProgress(int NewMax)
        {
            _conversionProgress = new ProgressChangeEventArgs(NewMax, 0);
            this.ConversionProgressChangeEvent?.Invoke(this, _conversionProgress);
        }
        private void IncrementConversionProgress()
        {
            // Progress can grow past the maximum if more increments than the reset value are made;
            // nothing here clamps it.
            _conversionProgress.Progress++;
            this.ConversionProgressChangeEvent?.Invoke(this, _conversionProgress);
        }

        // Action progress bar operations
        private void ResetActionProgress(int NewMax)
        {
            _actionProgress = new ProgressChangeEventArgs(NewMax, 0);
            this.ActionProgressChangeEvent?.Invoke(this, _actionProgress);
        }
        private void IncrementActionProgress()
        {
            _actionProgress.Progress++;
            this.ActionProgressChangeEvent?.Invoke(this, _actionProgress);
        }

        // Two folders match when both are organization folders of the same organization
        internal static bool IsSameOrgFolder(FolderPath x, FolderPath y)
        {
            // Pattern matching yields false when either folder is not an OrgFolder, so two
            // identical non-organization folders never match.
            return x is OrgFolder xOrg && y is OrgFolder yOrg && xOrg.OrgId == yOrg.OrgId;
        }
    }
}
