/*
 * Maps the program's FilePath and FolderPath values onto blob names in one container. Every name
 * starts with "Files", then an org id or the folder parts, all joined with "/". Reads and writes
 * go through AzureFileHeaderStream on block blob references. Listings use prefix queries, and the
 * blob names they return are parsed back into typed paths. Creating, deleting and checking
 * folders, and Move, do nothing and report success or true, because folders here are only name
 * prefixes. Copy starts a copy on the storage side and blocks while it polls the destination until
 * the copy finishes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.Azure.Storage;
using Microsoft.Azure.Storage.Blob;
using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;

namespace ValvoVex.DMZ.Core.FileSystem.Azure
{
    /// <summary>
    /// Allows reading and writing data to an Azure Blob Container. Note that there are usually two different Azure Blob implementations:
    /// The Azure Blob Store and the Azure Data Lake. This implementation is for the Azure Blob Store.
    /// </summary>
    internal class AzureFileSystem : IFileSystem
    {
        /// <summary>
        /// The root segment of every blob name; ParseAzureFilePath expects it as the first segment.
        /// </summary>
        private const string FILES_FOLDER_PREFIX = "Files";
        private const string DIR_SEPARATOR = "/";
        /// <summary>
        /// Wait between CopyState polls while a copy is pending, one second.
        /// </summary>
        private const int BLOB_COPY_CHECK_INTERVAL_MS = 1000;
        private readonly ILogger _logger;
        private readonly CloudBlobContainer _blobContainer;
        private readonly AzureBlobSettings _azureSettings;
        
        public AzureFileSystem(ILogger logger, AzureBlobSettings azureSettings, CloudBlobContainer blobContainer)
        {
            _logger = logger;
            _azureSettings = azureSettings;
            _blobContainer = blobContainer;
        }
        
        public FileHeaderStream OpenRead(FilePath dataFilePath)
        {
            // GetBlockBlobReference can return null when the name cannot be turned into a
            // reference, and that null is passed on unchanged.
            return AzureFileHeaderStream.OpenRead(_azureSettings, GetBlockBlobReference(dataFilePath), _logger);
        }

        public FileHeaderStream OpenWrite(FilePath dataFilePath)
        {
            return AzureFileHeaderStream.OpenWrite(_azureSettings, GetBlockBlobReference(dataFilePath), _logger);
        }

        /// <summary>
        /// Noop for Azure Blob Store since there are no directories or even the idea of a directory.
        /// </summary>
        public IHasErrorResult CreateDirectoryIfNotExists(FolderPath folderPath)
        {
            return Result.Success();
        }

        public IEnumerable<FilePath> ListFiles(FolderPath parentFolder)
        {
            // The trailing "/" keeps the prefix inside this folder, so "Files/12/" does not match
            // blobs under "Files/123".
            var searchPrefix = GetSearchPrefix(parentFolder);
            return ListBlobsWithPrefix(searchPrefix).Select(blob => ParseAzureFilePath(blob.Name));
        }
        
        public IEnumerable<FilePathWithTimeStamp> ListFilesWithTimeStamp(FolderPath parentFolder, FileTimestampType timestampType)
        {
            var searchPrefix = GetSearchPrefix(parentFolder);
            
            // ToList runs the listing and reads every timestamp here. ListFiles instead returns a
            // deferred query that runs when the caller enumerates it.
            return ListBlobsWithPrefix(searchPrefix).Select(blob => new FilePathWithTimeStamp
            {
                TimestampType = timestampType,
                Timestamp = GetBlobTimestamp(blob, timestampType),
                Path = ParseAzureFilePath(blob.Name)
            }).ToList();
        }

        public IEnumerable<FolderPath> ListDirectories(FolderPath parentFolder)
        {
            var searchPrefix = GetSearchPrefix(parentFolder);
            // A directory listing that is not flat returns both blobs and subdirectories; only the
            // subdirectories are kept and parsed into folder paths.
            return _blobContainer.GetDirectoryReference(searchPrefix).ListBlobs().OfType<CloudBlobDirectory>().Select(ParseAzureFolderPath);
        }

        /// <summary>
        /// We cannot really delete cloud folders, they mostly exist  virtually based on folder naming. Therefore, just return success without doing anything.
        /// </summary>
        public IHasErrorResult DeleteFolder(FolderPath folderPath)
        {
            return Result.Success();
        }
        
        public IHasErrorResult DeleteFolderWithContents(FolderPath folder)
        {
            var prefix = TranslateToAzureBlobName(folder);

            IHasErrorResult result = Result.Success();
            // A flat listing returns every blob under the folder, including blobs in nested
            // folders.
            var blobsInFolder = _blobContainer.GetDirectoryReference(prefix).ListBlobs(true);
            
            // Deletion goes on after a failure, so the returned result holds only the last
            // failure; each failure is also logged in DeleteBlob.
            foreach (var blob in blobsInFolder)
            {
                var deleteBlobResult = DeleteBlob(blob as CloudBlockBlob);
                if (!deleteBlobResult.IsSuccessful)
                {
                    result = deleteBlobResult;
                }
            }

            return result;
        }
        
        public IHasErrorResult Copy(FilePath sourceFilePath, FilePath destinationFilePath)
        {
            IHasErrorResult result = Result.Success();
            
            try
            {
                var sourceBlob = GetBlockBlobReference(sourceFilePath);
                var destinationBlob = GetBlockBlobReference(destinationFilePath);

                // StartCopy returns an id for the copy, which then runs on the storage side.
                var copyId = destinationBlob.StartCopy(sourceBlob);
                var checkCopyTask = Task.Run(() => DelayUntilCopyIsDone(copyId, destinationBlob));

                // Blocking on the polling task makes Copy synchronous for callers.
                checkCopyTask.Wait();

                result = checkCopyTask.Result;

            }
            catch (StorageException e)
            {
                // A StorageException from building a reference or starting the copy becomes an
                // error result of type NotFound.
                result = Result.Error(new Error
                {
                    ErrorType = ErrorType.NotFound,
                    ErrorCode = (int)ErrorMessageKeys.CouldNotStartCopyFileBetweenFileSystems,
                    Description = e.Message
                });
            }

            var successText = "";
            if (result.IsSuccessful)
            {
                successText = $"Copy blob {sourceFilePath} to {destinationFilePath} OK";
            }
            else
            {
                successText = $"Failed to copy blob {sourceFilePath} to {destinationFilePath}: {result.Error.Description}";
            }
            // Success and failure are both logged at MoreDebug with both paths.
            _logger.LogMessage(LogLev.MoreDebug, $"AzureFileSystem.Copy: {successText}");

            return result;
        }
        
        /// <summary>
        /// We cannot move files during transactions. For Azure, we can copy (slower) or use an API like MoveByRename because Azure Blobs (Azure Data Lake)
        /// have the concept of 'folders' (they are actually like tags on the file's metadata and are not mandatory). Therefore, just return success and wait
        /// to see if things still work. 
        /// </summary>
        public IHasErrorResult Move(FilePath source, FilePath destination)
        {
            return Result.Success();
        }

        public IHasErrorResult Delete(FilePath dataFilePath)
        {
            var blob = GetBlockBlobReference(dataFilePath);
            return DeleteBlob(blob);
        }

        public IHasErrorResult DeleteSecure(FilePath dataFilePath)
        {
            // Identical to Delete.
            return Delete(dataFilePath);
        }

        public bool Exists(FolderPath folder)
        {
            // Folders are only name prefixes here, so every folder is reported as existing.
            return true;
        }

        public bool Exists(FilePath filePath)
        {
            var blob = GetBlockBlobReference(filePath);
            // A null reference, when the name could not be built, gives false.
            return blob?.Exists() ?? false;
        }

        private static string GetSearchPrefix(FolderPath folder)
        {
            return TranslateToAzureBlobName(folder) + DIR_SEPARATOR;
        }
        
        private IEnumerable<CloudBlob> ListBlobsWithPrefix(string prefix)
        {
            // This means we don't have to recurse into folders with a simple enumerable:
            var listAll = true;
            // The flat listing is filtered to items whose runtime type derives from CloudBlob,
            // such as block blobs, and then cast.
            return _blobContainer.ListBlobs(prefix, listAll)
                .Where(blob => blob.GetType().IsSubclassOf(typeof(CloudBlob)))
                .Cast<CloudBlob>();
        }
        
        /// <summary>
        /// Get a cloud BLOB that contains data. If an error happens trying to access the blob (e.g., encoding issues), return null.
        /// </summary>
        private CloudBlockBlob GetBlockBlobReference(FilePath dataFilePath)
        {
            CloudBlockBlob blob = null;
            try
            {
                // A StorageException is logged at AllDebug, and null is returned instead of being
                // thrown.
                blob = _blobContainer.GetBlockBlobReference(TranslateToAzureBlobName(dataFilePath));
            }
            catch (StorageException e)
            {
                _logger.LogMessage(LogLev.AllDebug, $"{nameof(AzureFileSystem)}.{nameof(GetBlockBlobReference)}: could not get blob reference {dataFilePath}: {e.Message}");
            }
            return blob;
        }

        private static string TranslateToAzureBlobName(FilePath filePath)
        {
            // For example, an OrgFolder with OrgId 12 and file "x.dat" gives "Files/12/x.dat".
            var strings = new List<string> {TranslateToAzureBlobName(filePath.Folder), filePath.FileName};
            return string.Join(DIR_SEPARATOR, strings);
        }

        private static string TranslateToAzureBlobName(FolderPath folderPath)
        {
            // Every name starts with the "Files" segment.
            var strings = new List<string> { FILES_FOLDER_PREFIX }; // Wrap everything in dedicated folder in Azure Container
            switch (folderPath)
            {
                // An OrgFolder becomes just its OrgId. Any other folder adds its Parts in order,
                // so Parts ["a","b"] gives "Files/a/b".
                case OrgFolder orgFolder:
                    strings.Add(orgFolder.OrgId.ToString());
                    break;
                default:
                    strings.AddRange(folderPath.Parts);
                    break;
            }
            return string.Join(DIR_SEPARATOR, strings);
        }

        private IHasErrorResult DeleteBlob(CloudBlockBlob blob)
        {
            IHasErrorResult result = Result.Success();

            try
            {
                // DeleteIfExists makes a missing blob count as success.
                blob.DeleteIfExists();
            }
            catch (StorageException e)
            {
                result = Result.Error(new Error
                {
                    ErrorType = ErrorType.NotFound,
                    ErrorCode = (int) ErrorMessageKeys.CouldNotStartCopyFileBetweenFileSystems,
                    Description = e.Message
                });
            }

            var successText = result.IsSuccessful ? $"Delete blob {blob.Name} OK" : $"Failed to delete blob {blob.Name}: {result.Error.Description}";
            _logger.LogMessage(LogLev.MoreDebug, $"AzureFileSystem.DeleteBlob: {successText}");
            
            return result;
        }
        
        // Keep checking regularly if copy operation is done and return a result object telling if it succeeded or failed
        private async Task<IHasErrorResult> DelayUntilCopyIsDone(string copyId, CloudBlockBlob destinationBlob)
        {
            var logMessageMethodName = $"{nameof(AzureFileSystem)}.{nameof(DelayUntilCopyIsDone)}";
            var logMessageOperationDescription = $"Blob Copy operation of {copyId}";

            while (true)
            {
                // CopyState reflects only the last attribute fetch, so it is refreshed on every
                // pass.
                await destinationBlob.FetchAttributesAsync();
                var copyState = destinationBlob.CopyState;
            
                // A different copy id means another copy now owns the destination; this counts as
                // success without checking that copy's outcome.
                if (copyState.CopyId != copyId)
                {
                    _logger.LogMessage(LogLev.AllDebug, $"{logMessageMethodName}: {logMessageOperationDescription}, another item {copyState.CopyId} is in progress");
                    return Result.Success();
                }

                switch (copyState.Status)
                {
                    // Invalid re-fetches the attributes straight away, without waiting.
                    case CopyStatus.Invalid:
                        continue;
                    case CopyStatus.Pending:
                        _logger.LogMessage(LogLev.AllDebug, $"{logMessageMethodName}: {logMessageOperationDescription}. Status: {copyState.Status}");
                        await Task.Delay(BLOB_COPY_CHECK_INTERVAL_MS);
                        break;
                    case CopyStatus.Success:
                        _logger.LogMessage(LogLev.AllDebug, $"{logMessageMethodName}: {logMessageOperationDescription}. Status: {copyState.Status}");
                        return Result.Success();
                    // Aborted and Failed both become a CopyFileFailed error that carries the
                    // storage status message.
                    case CopyStatus.Aborted:
                    case CopyStatus.Failed:
                        var error = new Error
                        {
                            ErrorType = ErrorType.NotFound,
                            ErrorCode = (int)ErrorMessageKeys.CopyFileFailed,
                            Description = $"{logMessageOperationDescription} failed. Status: {copyState.Status}. StatusMessage: {copyState.StatusDescription}"
                        };
                        _logger.LogMessage(LogLev.AllDebug, $"{logMessageMethodName}: {error.Description}");
                            
                        return Result.Error(error);
                    default:
                        // Any other status throws instead of returning a result.
                        throw new ArgumentOutOfRangeException();
                }
            }
        }
        
        private FilePath ParseAzureFilePath(string blobName)
        {
            // For example, "Files/12/SH" splits into ["Files","12","SH"].
            var parts = blobName.Split(DIR_SEPARATOR.ToCharArray());
            // An unexpected shape is only logged as a warning; parsing goes on with the same
            // parts.
            if (parts.Length < 2 || !IsExpectedName(parts[0], FILES_FOLDER_PREFIX))
            {
                _logger.LogMessage(LogLev.Warning, $"{nameof(AzureFileSystem)}.{nameof(ParseAzureFilePath)}: Found blob that cannot be handled: {blobName}");
            }

            // This runs before the data-file check because "Files/12/SH" also passes IsDataFile;
            // in the other order it would become a DataFilePath.
            if (IsShFile(parts, out var orgId))
            {
                return new ShFilePath(orgId);
            }

            // Three segments with a numeric second one give a data file in that org's folder, for
            // example "Files/12/a.csv".
            if (IsDataFile(parts, out orgId))
            {
                return new DataFilePath(new DataFolderPath(orgId), parts[2]);
            }

            // Matches "Files/Checkpoints/name", with "Checkpoints" compared ignoring case.
            if (IsCheckpointsFile(parts))
            {
                return new FilePath(new CheckpointsFolder(), parts[2]);
            }
            
            // Don't know what we are handling so just return the raw path.
            return new FilePath(new FolderPath(parts.Take(parts.Length - 1).Skip(1).ToList()), parts.Last());
        }

        private FolderPath ParseAzureFolderPath(CloudBlobDirectory blobDir)
        {
            // A directory prefix ends in "/". For example, "Files/12/" + "dummy" is parsed as a
            // file path, so the file rules pick the folder type, and only its Folder is returned.
            var pathPlusExtra = blobDir.Prefix + "dummy";
            return ParseAzureFilePath(pathPlusExtra).Folder;
        }

        private static bool IsDataFile(string[] parts, out int orgId)
        {
            // orgId stays -2 only when the segment count is not 3; a TryParse that fails leaves 0.
            orgId = -2;
            return parts.Length == 3 && int.TryParse(parts[1], out orgId);
        }

        private static bool IsCheckpointsFile(string[] parts)
        {
            return parts.Length == 3 && IsExpectedName(parts[1], "Checkpoints");
        }

        private static bool IsShFile(string[] parts, out int orgId)
        {
            orgId = -2;
            return parts.Length == 3 && int.TryParse(parts[1], out orgId) && IsExpectedName(parts[2], "SH");
        }

        private static bool IsExpectedName(string actual, string expected)
        {
            // Ordinal comparison that ignores case.
            return string.Compare(actual, expected, StringComparison.OrdinalIgnoreCase) == 0;
        }

        private static DateTimeOffset? GetBlobTimestamp(CloudBlob blob, FileTimestampType timestampType)
        {
            switch (timestampType)
            {
                case FileTimestampType.Created:
                    return blob.Properties.Created;
                case FileTimestampType.LastModified:
                    return blob.Properties.LastModified;
                default:
                    // In ListFilesWithTimeStamp this exception comes out during ToList.
                    throw new NotSupportedException($"Unknown timestamp type {timestampType}");
            }
        }
    }
}
