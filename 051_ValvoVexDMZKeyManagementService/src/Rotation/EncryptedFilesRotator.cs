/*
 * Re-encrypts every stored file of one organisation as a key rotation step, and can resume after
 * an interruption or retry only the files that failed earlier. DoRotation reads the resume
 * counters and earlier failures from the rotation state. It asks GetOrgFilesFromDatabase for the
 * org's files in ascending ID order, then runs RotateFile on each one. After each file it reports
 * progress, failures and resolved failures through the supplied callbacks. RotateFile writes a
 * sibling "_NEWKEY" file, deletes the original and renames the sibling into place, so an
 * interrupted rotation can be completed on a later run.
 */
namespace ValvoVex.DMZ.KeyManagementService.Rotation
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text;
    using System.Threading;
    using Application.Contracts.FileSystem;
    using Application.Contracts.Infrastructure.Data;
    using Application.Contracts.KeyManagement;
    using Core;
    using Core.Cryptography;
    using Crosscutting.Contracts;
    using Crosscutting.Contracts.Settings;
    using Cryptography.Contracts;
    using State;
    using DataFilePath = Application.Contracts.FileSystem.DataFilePath;

    public class EncryptedFilesRotator : BaseRotationAction
    {
        /// <summary>
        /// Appended to a file's name to form its temporary sibling, e.g. file "1234" is rewritten
        /// as "1234_NEWKEY" in the same folder.
        /// </summary>
        private const string NewKeyFileSuffix = "_NEWKEY";
        /// <summary>
        /// Taken from the factory once per rotator and released only in Dispose, so every query in
        /// this instance shares one connection.
        /// </summary>
        private readonly IDataConnection _dataConnection;
        private readonly IFileSystem _fileSystem;
        /// <summary>
        /// Read once at construction; when false, DoRotation returns straight away and no file or
        /// database work is done.
        /// </summary>
        private readonly bool _isUsingFileEncryption;
        private readonly OrgKey _newOrgKey;

        public EncryptedFilesRotator(int orgId, ILogger logger, IConfigurationProvider configProvider,
            IDataConnectionFactory dataConnectionFactory, IFileSystem fileSystem, IOrgKeyProvider orgKeyProvider)
            : base(orgId, logger)
        {
            _dataConnection = dataConnectionFactory.GetConnection();
            _fileSystem = fileSystem;

            var dmzFilesSettings = configProvider.GetConfiguration<DmzFilesSettings>();
            _isUsingFileEncryption = !dmzFilesSettings.DisableEncryption;
            _newOrgKey = orgKeyProvider.GetOrgKey(orgId);
        }

        /// <summary>
        /// A null FailedEncryptedFiles makes the lifted comparison false, so only a non-empty
        /// failure list asks for another (follow-up) pass.
        /// </summary>
        public override bool HasMoreWork(KeyRotationRotationState currentRotationState)
        {
            return currentRotationState.FailedEncryptedFiles?.Count > 0;
        }

        public override void Dispose()
        {
            _dataConnection.Dispose();
        }

        protected override void DoRotation(KeyRotationRotationState startingRotationState,
            Action<RotationProgressInfo> progressCallback, Action<FailedEncryptedData> errorCallback,
            Action<FailedEncryptedData> errorResolvedCallback, CancellationToken cancelToken)
        {
            // Follow-up passes only retry files listed in FailedEncryptedFiles, and the branches
            // below differ in how they report progress and errors.
            bool isFollowUp = startingRotationState.IsFollowUp;

            cancelToken.ThrowIfCancellationRequested();

            if (!_isUsingFileEncryption)
            {
                Logger.Debug($"{nameof(EncryptedFilesRotator)}.{nameof(DoRotation)}: skipping encrypted file rotation as local at-rest encryption is not being used");
                return;
            }

            Logger.Info(isFollowUp
                ? $"{nameof(EncryptedFilesRotator)}.{nameof(DoRotation)}: starting/continuing follow-up rotation of encrypted files"
                : $"{nameof(EncryptedFilesRotator)}.{nameof(DoRotation)}: starting/continuing initial rotation of encrypted files");

            // Counters start from the saved state, so a resumed run keeps counting from where the
            // last run stopped instead of from zero.
            int fileCount = startingRotationState.CompletedEncryptedFiles;
            int totalFileCount = startingRotationState.TotalEncryptedFiles;
            long fileSizeTotal = startingRotationState.CompletedEncryptedFileBytes;
            long totalFileSize = startingRotationState.TotalEncryptedFileBytes;
            int errorCount = startingRotationState.FailedEncryptedFiles?.Count ?? 0;
            // Keyed by FileId so follow-up can match files to their earlier failures. Two entries
            // with the same FileId make ToDictionary throw before any file is touched.
            var errorMap = startingRotationState.FailedEncryptedFiles?
                               .ToDictionary(error => error.FileId, error => error) ??
                           new Dictionary<string, FailedEncryptedFile>();

            // A positive saved total means an earlier run already counted the files. The totals
            // are then kept, because the resumed query returns only the files left over.
            bool haveMapsAndTotals = startingRotationState.TotalEncryptedFiles > 0;

            // Files are limited to those uploaded by TimeStarted and with an ID greater than
            // LastConvertedFileId, so uploads made during the rotation are left out.
            IEnumerable<RotationFileInfo> orgFiles = GetOrgFilesFromDatabase(startingRotationState.TimeStarted,
                startingRotationState.LastConvertedFileId, cancelToken);

            if (isFollowUp)
            {
                orgFiles = orgFiles.Where(f => errorMap.ContainsKey(((FilePath) f.FilesystemPath).FileName));
            }

            // Materialising runs the whole query once, so the count, the size sum and the loop see
            // the same list, and the recordset is closed before any file is changed. A query
            // failure thrown here is outside the try and leaves DoRotation.
            var orgFilesList = orgFiles.ToList();

            if (!haveMapsAndTotals)
            {
                // Example: a first run finds 10 files of 5000 bytes. If it stops after 4, the
                // saved totals stay 10 and 5000 while the resumed query returns the remaining 6.
                totalFileCount = orgFilesList.Count();
                totalFileSize = orgFilesList.Sum(file => file.FileSize);
            }

            Logger.Info(isFollowUp
                ? $"{nameof(EncryptedFilesRotator)}.{nameof(DoRotation)}: found {orgFilesList.Count} files that still need to be rotated due to previous error"
                : $"{nameof(EncryptedFilesRotator)}.{nameof(DoRotation)}: found {totalFileCount} total files, {totalFileSize} total bytes to rotate");

            // Sent before any file is processed, so observers learn the current step even when the
            // list is empty.
            progressCallback(new RotationProgressInfo() {
                CurrentStep = isFollowUp
                                             ? RotationStep.EncryptedFilesFollowUp
                                             : RotationStep.EncryptedFilesInitial
            });

            foreach (var orgFile in orgFilesList)
            {
                // Placed outside the try, so a cancellation propagates instead of being recorded
                // as a failure for this file.
                cancelToken.ThrowIfCancellationRequested();
                try
                {
                    RotateFile(orgFile.FilesystemPath, out long rotatedBytes);

                    fileCount++;
                    fileSizeTotal += rotatedBytes;

                    Logger.Info(
                        $"{nameof(EncryptedFilesRotator)}.{nameof(DoRotation)}: {fileCount}/{totalFileCount} files rotated ({fileSizeTotal}/{totalFileSize} bytes)");
                    // LastConvertedFileId advances only on a success in the initial pass. A failed
                    // file is skipped past once a later file succeeds, and is left to the
                    // follow-up pass through its error record.
                    var progressInfo = new RotationProgressInfo() {
                        CompletedEncryptedFiles = fileCount,
                        TotalEncryptedFiles = totalFileCount,
                        CompletedEncryptedFileBytes = fileSizeTotal,
                        TotalEncryptedFileBytes = totalFileSize,
                        LastConvertedFileId = isFollowUp ? null : orgFile.FilesystemPath.FileName,
                        CurrentStep = isFollowUp
                                             ? RotationStep.EncryptedFilesFollowUp
                                             : RotationStep.EncryptedFilesInitial
                    };
                    progressCallback(progressInfo);

                    // In the initial pass a success has no earlier error to clear.
                    if (!isFollowUp)
                    {
                        continue;
                    }
                    if (errorMap.TryGetValue(orgFile.FilesystemPath.FileName, out var error))
                    {
                        errorResolvedCallback(error);
                        // Tracks how many failures remain, for the closing log line only.
                        errorCount--;
                    }
                    else
                    {
                        Logger.Warning(
                            $"{nameof(EncryptedFilesRotator)}.{nameof(DoRotation)}: Could not find associated error object for file ID " +
                            orgFile.FilesystemPath.FileName);
                    }
                }
                catch (Exception ex)
                {
                    Logger.Error(
                        $"{nameof(EncryptedFilesRotator)}.{nameof(DoRotation)}: Caught exception while rotating file {orgFile.FilesystemPath.FileName} for org {OrgId}");
                    Logger.Exception($"{nameof(EncryptedFilesRotator)}.{nameof(DoRotation)}", ex);

                    // A failure during follow-up leaves the existing error record as it is, so no
                    // duplicate is reported and errorCount stays unchanged.
                    if (isFollowUp)
                    {
                        continue;
                    }

                    {
                        // The record holds the IDs that follow-up uses to find the file again,
                        // plus the user-facing name and folder path and the exception message.
                        errorCallback(new FailedEncryptedFile {
                            FileId = orgFile.FilesystemPath.FileName,
                            FolderId = orgFile.FilesystemPath.Folder.Name,
                            FileName = orgFile.OriginalFilename,
                            FolderPath = orgFile.FolderPath,
                            ErrorMessage = ex.Message
                        });
                        errorCount++;
                    }
                }
            }
            Logger.Info(
                isFollowUp
                    ? $"{nameof(EncryptedFilesRotator)}.{nameof(DoRotation)}: completed follow-up of {orgFilesList.Count} files ({errorCount} errors remain)"
                    : $"{nameof(EncryptedFilesRotator)}.{nameof(DoRotation)}: completed rotating {totalFileCount} total files, {totalFileSize} total bytes ({errorCount} errors)");
        }

        /// <summary>
        /// rotatedBytes is the plaintext length of the copied data, or 0 when only an interrupted
        /// rename is completed, so progress bytes can differ from the database FileSize.
        /// </summary>
        private void RotateFile(DataFilePath filePath, out long rotatedBytes)
        {
            Logger.Debug($"{nameof(EncryptedFilesRotator)}.{nameof(RotateFile)}: rotating {filePath}");

            var newKeyFilePath = new DataFilePath(filePath.Folder, $"{filePath.FileName}{NewKeyFileSuffix}");

            // If the newkey file already exists and the original is gone, an earlier run stopped
            // before the move, so finish the move. Otherwise remove the stale newkey file.
            if (_fileSystem.Exists(newKeyFilePath))
            {
                if (!_fileSystem.Exists(filePath))
                {
                    // Reaching here means an earlier run had already deleted the original, so the
                    // sibling holds the only copy and moving it finishes the rotation.
                    _fileSystem.Move(newKeyFilePath, filePath);
                    rotatedBytes = 0;
                    Logger.Debug($"{nameof(EncryptedFilesRotator)}.{nameof(RotateFile)}:   completed earlier rename, finished rotating file");
                    return;
                }
                // When both files exist the sibling may be partial, so it is discarded and the
                // conversion starts over from the original.
                _fileSystem.DeleteSecure(newKeyFilePath);
            }

            // Decrypt file to a tempfile with the new key.
            using (var decryptStream = Encryption.OpenFileForDecryption(filePath, _fileSystem))
            {
                // Both streams are disposed before the original is deleted, so the new file is
                // complete and closed before it replaces the old one.
                using (var encryptStream = Encryption.OpenFileForEncryption(newKeyFilePath, _fileSystem))
                {
                    decryptStream.CopyTo(encryptStream);

                    rotatedBytes = decryptStream.LengthPlain;
                }
            }

            Logger.Debug($"{nameof(EncryptedFilesRotator)}.{nameof(RotateFile)}:   data converted, deleting old file");

            // From this delete until the Move below only the sibling exists, which is exactly the
            // state the recovery branch above completes.
            _fileSystem.DeleteSecure(filePath);

            Logger.Debug(
                $"{nameof(EncryptedFilesRotator)}.{nameof(RotateFile)}:   deleted old file, renaming new file");
            _fileSystem.Move(newKeyFilePath, filePath);
            Logger.Debug($"{nameof(EncryptedFilesRotator)}.{nameof(RotateFile)}:   rename complete, finished rotating file");
        }

        private IEnumerable<RotationFileInfo> GetOrgFilesFromDatabase(DateTime startTime,
            string lastConvertedFileId, CancellationToken cancelToken)
        {
            // Runs on the first enumeration of this iterator, not when it is called, because the
            // method body is deferred by yield.
            cancelToken.ThrowIfCancellationRequested();

            Logger.Debug(
                $"{nameof(EncryptedFilesRotator)}.{nameof(GetOrgFilesFromDatabase)}: querying files from database for org {OrgId}");
            const string orgIdColumn = "InstID";
            const string uploadStampColumn = "UploadStamp";

            // Values go in as named parameters formatted by the connection; only column names and
            // fixed text are part of the SQL string.
            var sqlBuilder = new StringBuilder(
                $"SELECT files.ID,files.FolderID,files.FileSize,files.CurrentFileTypeID,files.OriginalFilename,"
                + "folders.FolderPath,folders.FolderType "
                + $"FROM files LEFT JOIN folders ON files.FolderID=folders.ID WHERE files.InstID="
                + _dataConnection.FormatParameterName(orgIdColumn)
                + $" AND files.UploadStamp <= {_dataConnection.FormatParameterName(uploadStampColumn)} ");

            var parameters = new Dictionary<string, object>
                                {{orgIdColumn, OrgId}, {uploadStampColumn, startTime}};

            // When the ID is null or empty there is no lower bound, so a fresh run starts from the
            // first file.
            if (!string.IsNullOrEmpty(lastConvertedFileId))
            {
                sqlBuilder.Append("AND files.ID > " + _dataConnection.FormatParameterName("ID") + " ");
                parameters.Add("ID", lastConvertedFileId);
            }

            // Ascending ID order is what lets LastConvertedFileId act as a resume point with the
            // "ID >" filter above.
            sqlBuilder.Append("ORDER BY files.ID ASC");

            using (var rs = _dataConnection.GetRecordset(sqlBuilder.ToString(), parameters, false, out var recordsetError, false))
            {
                if (rs != null)
                {
                    // Each row is yielded as it is read, with a cancellation check per row. ToList
                    // in DoRotation drains all rows before rotation begins.
                    while (!rs.EOF)
                    {
                        cancelToken.ThrowIfCancellationRequested();
                        int folderId = Convert.ToInt32(rs["FolderID"].Value);
                        string fileId = rs["ID"].Value.ToString();
                        var filePath = new DataFilePath(OrgId, folderId, fileId);
                        yield return new RotationFileInfo() {
                            FilesystemPath = filePath,
                            OriginalFilename = rs["OriginalFilename"].Value.ToString(),
                            FolderPath = rs["FolderPath"].Value.ToString(),
                            FileSize = Convert.ToInt64(rs["FileSize"].Value)
                        };
                        rs.MoveNext();
                    }
                }
                else
                {
                    // A null recordset is turned into an exception that carries the connection's
                    // error text; it is logged here and then thrown to the caller's enumeration.
                    var ex = new ApplicationException(
                        $"Error querying for files to rotate for org {OrgId}: {recordsetError}");
                    Logger.Exception($"{nameof(EncryptedFilesRotator)}.{nameof(GetOrgFilesFromDatabase)}", ex);
                    throw ex;
                }
            }
        }

        /// <summary>
        /// One row of the query. FilesystemPath locates the file on disk, and the other fields feed
        /// the totals and the failure records.
        /// </summary>
        private class RotationFileInfo
        {
            public DataFilePath FilesystemPath { get; set; }
            public string OriginalFilename { get; set; }
            public string FolderPath { get; set; }
            public long FileSize { get; set; }
        }
    }
}
