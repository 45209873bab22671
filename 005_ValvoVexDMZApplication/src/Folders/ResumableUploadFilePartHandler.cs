/*
 * Handles one chunk of a resumable file upload into a folder, or into an attachment when the
 * folder id is 0. GetUploadStream validates the folder, the file row, the saved transfer row and
 * the Content-Range in turn, then restores the FileTransferStream saved by earlier chunks or
 * creates a new one, and returns it as the stream the chunk is written into. Stream events update
 * live transfer progress and, when a chunk ends before the file is complete, save the stream state
 * back to the transfer row. ScanAsync and GetResult act only after the final chunk: GetResult
 * checks the hash and the scan results, then finishes or aborts the upload. The methods share
 * per-request fields, so GetUploadStream must run first, ScanAsync before GetResult, and one
 * instance serves a single chunk.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http.Headers;
using System.Runtime.Serialization.Formatters.Binary;
using System.Threading;
using System.Threading.Tasks;
using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Files.Scanning;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Packages;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.TransferStatus.Service;
using ValvoVex.DMZ.Application.Files;
using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Users;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Crosscutting.Contracts;
using static ValvoVex.DMZ.Cryptography.Contracts.EncryptedStream;

namespace ValvoVex.DMZ.Application.Folders
{
    /// <summary>
    /// Upload a part of a file to a Folder
    /// </summary>
    public class ResumableUploadFilePartHandler : IResumableFileUploadRequestHandler<FolderUploadFilePartRequest, FileDetailsResult>
    {
        private readonly SILGlobals _globals;
        private readonly SILCurrentUser _currentUser;
        private readonly SILLargeXfer _largeXfer;
        private readonly SILGetMsg _i18n;
        private readonly IFileScannerCollectionFactory _fileScannerFactory;
        private readonly IFileSystem _fileSystem;
        private readonly IActiveTransfersUpdateService _activeTransfersUpdateService;
        /// <summary>
        /// Used for results when a real folder id was given; the attachment handler below is used
        /// when the folder id is 0.
        /// </summary>
        private readonly IRequestHandler<FileRequest, FileDetailsResult> _fileDetailsHandler;
        private readonly IRequestHandler<AttachmentRequest, FileDetailsResult> _attachmentDetailsHandler;
        private readonly IFileSystemFactory _fileSystemFactory;
        private readonly IGlobalEngine _globalEngine;
        /// <summary>
        /// Supplies MaxUploadChunkSize, which CheckRange enforces on every chunk.
        /// </summary>
        private readonly IResumableUploadConfigurationProvider _resumableUploadConfigurationProvider;

        /// <summary>
        /// The id from the request, where 0 selects the attachment path. _targetFolderId is the
        /// folder actually used in queries and data paths, which is the link target when the
        /// request names a linked subfolder.
        /// </summary>
        private int _folderId;
        private int _targetFolderId;
        private string _fileName;
        private string _fileId;
        private string _originalUploadComment;
        /// <summary>
        /// Declared by the client; CheckRange rejects the chunk unless it equals the span of
        /// _range.
        /// </summary>
        private long _chunkSize;
        private ContentRangeHeaderValue _range;
        private string _fileHash;
        /// <summary>
        /// Serialized FileTransferStream from earlier chunks, decrypted and base64-decoded; zero
        /// bytes means no earlier state, so a fresh stream is created.
        /// </summary>
        private byte[] _uploadState;
        private int _orgId;
        private long _fileSize;
        private FileTransferStream _fileUploadStream;
        /// <summary>
        /// Any non-zero value marks the request as failed; GetResult, ScanAsync and CreateOutput
        /// all check it first.
        /// </summary>
        private int _errorCode;
        private string _errorDescription = string.Empty;
        /// <summary>
        /// Running byte count reported to the transfer status service; it starts at the chunk's
        /// range start.
        /// </summary>
        private long _sendBytes;
        /// <summary>
        /// Read from the transfer row, then overwritten with -1 if the status connection cannot be
        /// opened. A value of 0 disables event subscription and the final status update.
        /// </summary>
        private long _xferId;
        private int _folderType;
        /// <summary>
        /// Starts empty so that GetResult and FinishUpload work unchanged when no scan ran.
        /// </summary>
        private ICollection<FileScanResult> _scanResult = new List<FileScanResult>();

        /// <summary>
        /// Passed to FileDetailsResult.SetError so that each listed error code is reported with its
        /// matching ErrorType.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodesToErrorTypes = new Dictionary<int, ErrorType>
        {
            {2092, ErrorType.Concurrency},
            {2850, ErrorType.Generic},
            {3800, ErrorType.Generic},
            {2710, ErrorType.Generic},
            {3977, ErrorType.Validation},
            {2056, ErrorType.NotFound},
            {2982, ErrorType.Internal},
            {2102, ErrorType.Internal},
            {6100, ErrorType.Internal},
            {6150, ErrorType.Internal},
            {6102, ErrorType.Internal}
        };

        public ResumableUploadFilePartHandler(
            SILGlobals globals,
            SILCurrentUser currentUser,
            SILLargeXfer largeXfer,
            SILGetMsg i18n,
            IFileScannerCollectionFactory fileScannerFactory,
            IActiveTransfersUpdateService activeTransfersUpdateService,
            IFileSystemFactory fileSystemFactory,
            IGlobalEngine globalEngine,
            IRequestHandler<FileRequest, FileDetailsResult> fileDetailsHandler,
            IResumableUploadConfigurationProvider resumableUploadConfigurationProvider,
            IRequestHandler<AttachmentRequest, FileDetailsResult> attachmentDetailsHandler)
        {
            _globals = globals;
            _currentUser = currentUser;
            _largeXfer = largeXfer;
            _i18n = i18n;
            _fileScannerFactory = fileScannerFactory;
            _activeTransfersUpdateService = activeTransfersUpdateService;
            _fileSystemFactory = fileSystemFactory;
            // The file system is created once here and reused whenever a saved upload reopens its
            // data file.
            _fileSystem = _fileSystemFactory.Create();
            _globalEngine = globalEngine;
            _fileDetailsHandler = fileDetailsHandler;
            _resumableUploadConfigurationProvider = resumableUploadConfigurationProvider;
            _attachmentDetailsHandler = attachmentDetailsHandler;
        }

        /// <summary>
        /// Every check records its error through SetParameterError and returns Stream.Null, so the
        /// chunk's bytes are discarded and GetResult reports the error. The order is required: the
        /// file query needs _targetFolderId, CheckRange needs _fileSize, and the data path and
        /// state need _orgId and _uploadState.
        /// </summary>
        public Stream GetUploadStream(FolderUploadFilePartRequest request)
        {
            _folderId = request.Id;
            _fileId = request.FileId;
            _range = request.UploadRange;
            _fileHash = request.FileHash;
            _chunkSize = request.ChunkSize;

            if (!CheckIsFolderIdExists())
            {
                return Stream.Null;
            }

            if (!CheckIsFileExists())
            {
                return Stream.Null;
            }

            if (!GetFileUploadInfo())
            {
                return Stream.Null;
            }

            if (!CheckRange())
            {
                return Stream.Null;
            }

            // Example: a range of bytes 1000-1999/5000 starts the count at 1000; an empty file has
            // no range, so the count starts at 0.
            _sendBytes = _range?.From ?? default(long);

            if (!_activeTransfersUpdateService.InitStatusConnection())
            {
                _xferId = -1;
            }

            // ScanAsync builds the same path from the same three fields, so the scan reads the
            // file this stream wrote.
            var dataFilePath = new DataFilePath(_orgId, _targetFolderId, _fileId);

            _fileUploadStream = DeserializeFileUploadStream(dataFilePath);

            SubscribeToStreamEvents();

            return _fileUploadStream;
        }

        /// <summary>
        /// Folder id 0 skips the lookup. Otherwise the query returns LinkID for a linked subfolder
        /// and ID for any other folder, so a missing row fails with 3800 and message 90512 carrying
        /// the file id.
        /// </summary>
        private bool CheckIsFolderIdExists()
        {
            if (_folderId == 0)
            {
                _targetFolderId = _folderId;
                return true;
            }

            var folder = new SQLBasicBuilder(_globals.objWrap, SqlTable.INCLUDE_FOLDERS)
                .AddComputedColumnToSelect(
                    string.Format("CASE WHEN FolderType={0} THEN LinkID ELSE ID END",
                                  (int) FolderType.SUBFOLDER_LINKED), "FolderId")
                .AddAndToWhere(string.Format("ID='{0}'", _folderId))
                .SelectQueryValue();

            if (folder == null)
            {
                SetParameterError(3800, 90512, _fileId);
                return false;
            }

            // The parsed value becomes the folder used by every later query and by the data file
            // path.
            _targetFolderId = int.Parse(folder);

            return true;
        }

        /// <summary>
        /// The file row must match the id, the current user as uploader, the resolved folder and
        /// Deleted=2. It supplies the organisation id for the data path, the expected total size
        /// and the name used in abort and finish calls.
        /// </summary>
        private bool CheckIsFileExists()
        {
            // Keeps the file id to digits only, because it is concatenated directly into the query
            // text below.
            if (!IsNumericId(_fileId))
            {
                SetParameterError(3800, 90512, _fileId);
                return false;
            }

            var file = new SQLBasicBuilder(_globals.objWrap, SqlTable.INCLUDE_FILES)
                .AddColumnToSelect("InstID")
                .AddColumnToSelect("FileSize")
                .AddColumnToSelect("OriginalFilename")
                .AddAndToWhere("ID='" + _fileId + "'")
                .AddAndToWhere("UploadUsername='" + EscapeSqlValue(_currentUser.Username) + "'")
                .AddAndToWhere(string.Format("FolderID='{0}'", _targetFolderId))
                .AddAndToWhere("Deleted=2")
                .SelectQueryRow();

            if (file == null)
            {
                SetParameterError(3800, 90512, _fileId);
                return false;
            }

            _orgId = int.Parse(file["InstID"]);
            _fileSize = long.Parse(file["FileSize"]);
            _fileName = file["OriginalFilename"];

            return true;
        }

        /// <summary>
        /// Accepts only ASCII digits, so "123" passes and "12a", "-5", null and the empty string
        /// fail; the length is not limited.
        /// </summary>
        private static bool IsNumericId(string value)
        {
            return !string.IsNullOrEmpty(value) && value.All(c => c >= '0' && c <= '9');
        }

        /// <summary>
        /// Doubles each single quote so the value stays inside its quoted SQL literal, turning a'b
        /// into a''b; null stays null.
        /// </summary>
        private static string EscapeSqlValue(string value)
        {
            return value?.Replace("'", "''");
        }

        /// <summary>
        /// Joins the transfer row to its file row and keeps it only if the current user uploaded
        /// the file. Comment and State are stored encrypted, and State is also base64 text.
        /// </summary>
        private bool GetFileUploadInfo()
        {
            var fileTable = SqlTable.INCLUDE_FILE_TRANSFERS.GetTableNameAttribute();
            var filesTable = SqlTable.INCLUDE_FILES.GetTableNameAttribute();

            var fileInfo = new SQLBasicBuilder(_globals.objWrap, SqlTable.INCLUDE_FILE_TRANSFERS)
                .AddColumnToSelect(fileTable, "Comment")
                .AddColumnToSelect(fileTable, "XferID")
                .AddColumnToSelect(fileTable, "State")
                .AddLeftJoin(filesTable, filesTable + ".ID=" + fileTable + ".FileID")
                .AddAndToWhere(fileTable + ".FileID='" + _fileId + "'")
                .AddAndToWhere(filesTable + ".UploadUsername='" + EscapeSqlValue(_currentUser.Username) + "'")
                .SelectQueryRow();

            if (fileInfo == null)
            {
                SetParameterError(3800, 90512, _fileId);
                return false;
            }

            _originalUploadComment = _globals.objUtility.DBFieldDecrypt(fileInfo["Comment"]);
            _xferId = long.Parse(fileInfo["XferID"]);
            _uploadState = Convert.FromBase64String(_globals.objUtility.DBFieldDecrypt(fileInfo["State"]));

            return true;
        }

        /// <summary>
        /// An empty file needs no range. Otherwise the range must carry a total equal to the file
        /// size, and its inclusive span must equal the declared chunk size and stay within the
        /// configured maximum. Example: bytes 0-1048575/4194304 gives a span of 1048576. A range
        /// without start and end gives a null span, which fails the chunk-size test.
        /// </summary>
        private bool CheckRange()
        {
            if (_fileSize == 0)
            {
                return true;
            }

            if (_range == null || _range.Length != _fileSize)
            {
                SetParameterError(3800, 90513);
                return false;
            }

            var size = _range.To - _range.From + 1; // HTTP range increments

            if (size != _chunkSize)
            {
                SetParameterError(3800, 90516);
                return false;
            }

            if (size > _resumableUploadConfigurationProvider.MaxUploadChunkSize)
            {
                SetParameterError(3800, 90514,
                                  _resumableUploadConfigurationProvider.MaxUploadChunkSize.ToString());
                return false;
            }

            return true;

        }

        /// <summary>
        /// Removes the transfer row once the last chunk is handled, so no later request can resume
        /// from the saved state.
        /// </summary>
        private void CleanFileUploadInfo()
        {
            var query = string.Format("DELETE FROM {0} WHERE FileID='{1}'", SqlTable.INCLUDE_FILE_TRANSFERS.GetTableNameAttribute(), _fileId);
            _globals.objWrap.DoUpdateQuery(query, null);
        }

        /// <summary>
        /// Restores the FileTransferStream from the saved upload state, handing the opened data file
        /// to the deserializer through the streaming context. Without saved state a new stream is created.
        /// </summary>
        private FileTransferStream DeserializeFileUploadStream(DataFilePath filePath)
        {
            if (_uploadState.Length == 0)
            {
                return CreateFileUploadStream(filePath);
            }

            // Allows up to 10 attempts with 1-second pauses, about 9 seconds of waiting, before
            // the last IOException is rethrown; other exception types propagate at once.
            const int maxRetries = 10;
            FileHeaderStream fileStream;
            var numTries = 1;
            while (true)
            {
                try
                {
                    fileStream = _fileSystem.OpenWrite(filePath);
                    break;
                }
                catch (IOException e)
                {
                    _globals.objDebug.Log(LogLev.ERROR, $"{nameof(ResumableUploadFilePartHandler)}: Error opening file {filePath} for writing (try {numTries} of {maxRetries}): {e.Message}");
                    // Throw original exception if we've exceeded max number of retries
                    if (numTries == maxRetries)
                    {
                        throw;
                    }
                    Thread.Sleep(1000);  // wait 1 second then try again
                    ++numTries;
                    continue;
                }
            }

            var serializer = new BinaryFormatter
            {
                Context = new System.Runtime.Serialization.StreamingContext(
                        System.Runtime.Serialization.StreamingContextStates.All, fileStream) 
            };

            FileTransferStream result;

            using (var ms = new MemoryStream(_uploadState))
            {
                // The cast throws if the stored state holds an object of another type.
                result = (FileTransferStream) serializer.Deserialize(ms);
            }

            return result;
        }

        /// <summary>
        /// Used for the first chunk: a new stream in write mode that receives the factory rather
        /// than an opened file.
        /// </summary>
        private FileTransferStream CreateFileUploadStream(DataFilePath filePath)
        {
            var fileTransferMode = CryptoMode.Write;

            return new FileTransferStream(
                filePath,
                fileTransferMode,
                _fileSystemFactory);
        }

        /// <summary>
        /// With _xferId 0 no handlers are attached, so there are no progress updates and
        /// NotifyFileTransfered never saves the state.
        /// </summary>
        private void SubscribeToStreamEvents()
        {
            if (_xferId == 0)
            {
                return;
            }

            _fileUploadStream.UpdateFileTransfer += UpdateFileTransferProgressStatus;
            _fileUploadStream.EndFileTransfer += NotifyFileTransfered;
        }

        /// <summary>
        /// An incomplete upload saves its stream state for the next chunk; a completed one is not
        /// saved because GetResult deletes the transfer row. Both handlers are then detached so
        /// they cannot fire again.
        /// </summary>
        private void NotifyFileTransfered(object sender, EventArgs e)
        {
            if (!IsUploadCompleted())
            {
                Serialize();
            }

            _fileUploadStream.UpdateFileTransfer -= UpdateFileTransferProgressStatus;
            _fileUploadStream.EndFileTransfer -= NotifyFileTransfered;
        }

        /// <summary>
        /// Example: starting at 1000, events of 500 and 500 bytes report 1500 and then 2000.
        /// </summary>
        private void UpdateFileTransferProgressStatus(object sender, Files.EventArgs.UpdateActiveTransferEventArgs e)
        {
            // Update the transfer status in the database when every batch of bytes
            // is uploaded so that transfer status takes place in real time
            _sendBytes += e.SentBytes;
            _activeTransfersUpdateService.Update(_xferId, _sendBytes);
        }

        /// <summary>
        /// Failed requests and intermediate chunks return early with only the error or an empty
        /// result. A completed upload compares the hex stream hash with the supplied one, ignoring
        /// case, and skips the check when no hash was sent. It then either aborts on a failed scan
        /// or finishes the upload. The transfer row is deleted and the status ended for every
        /// completed outcome, including failures.
        /// </summary>
        public FileDetailsResult GetResult()
        {
            if (_errorCode != 0 || !IsUploadCompleted())
            {
                //Error or incomplete upload
                return CreateOutput();
            }

            var calculatedHash = ByteArrayUtility.Convert.ToHex(_fileUploadStream.Hash);
            var isHashSupplied = !string.IsNullOrEmpty(_fileHash);

            if (!isHashSupplied || string.Equals(calculatedHash, _fileHash, StringComparison.CurrentCultureIgnoreCase))
            {
                var failedScan = _scanResult.FirstOrDefault(IsFailedScan);
                if (failedScan != null)
                {
                    HandleFailedScan(failedScan);
                }
                else
                {
                    string dlpViolation;
                    // Failures inside FinishUpload are carried through _errorCode and
                    // _errorDescription, which CreateOutput reads.
                    FinishUpload(isHashSupplied, out dlpViolation);
                }
            }

            else
            {
                HandleIntegrityCheckFailure();
            }

            CleanFileUploadInfo();
            EndTransferStatus();

            return CreateOutput(true);

        }

        /// <summary>
        /// The last chunk is the one ending on the final byte index, so a 5000-byte file completes
        /// when To is 4999. An empty file always counts as complete.
        /// </summary>
        private bool IsUploadCompleted()
        {
            return _fileSize == 0 || _range.To.Equals(_fileSize - 1);
        }

        /// <summary>
        /// Runs only after an error-free final chunk. An empty scanner collection leaves
        /// _scanResult empty, but a null collection is not treated as empty and is passed to the
        /// read stream. The results are read by GetResult, so this must complete first.
        /// </summary>
        public async Task ScanAsync()
        {
            if (_errorCode != 0 || !IsUploadCompleted())
            {
                return;
            }
            
            var scanners = _fileScannerFactory.GetFileScanners();
            if (scanners != null && scanners.Count == 0)
            {
                return;
            }

            var filePath = new DataFilePath(_orgId, _targetFolderId, _fileId);
            using (var readStream = new ScanningFileUploadReadStream(_fileName, filePath, scanners, _fileSystemFactory))
            {
                await readStream.ScanAsync();
                _scanResult = readStream.GetScanResults();
            }
        }

        /// <summary>
        /// Takes the error from the scan result; for code 6100 the description is prefixed with
        /// localized message 90001. The abort records which scanner failed.
        /// </summary>
        private void HandleFailedScan(FileScanResult failedScan)
        {
            _errorCode = failedScan.ErrorCode;
            _errorDescription = _errorCode == 6100
                                    ? _i18n.GetMsg(90001) + ": " + failedScan.ErrorDescription
                                    : failedScan.ErrorDescription;
            FailUpload(failedScan.ScannerName);
        }

        /// <summary>
        /// A completed scan fails only as a malware scan with a violation; a completed DLP
        /// violation is left to FinishUpload instead. An incomplete DLP scan fails when the DLP
        /// block-on-error flag is set, and every other incomplete scan type uses the AV flag.
        /// </summary>
        private bool IsFailedScan(FileScanResult result)
        {
            if (result.ScanCompleted)
            {
                return result.ScanType == FileScanType.MALWARE_SCAN && result.HasViolation;
            }

            if (result.ScanType != FileScanType.DLP_SCAN)
            {
                return SILUtility.IntToBool(_currentUser.InstAVBlockOnError);
            }

            return SILUtility.IntToBool(_currentUser.InstDLPBlockOnError);
        }

        /// <summary>
        /// A hash mismatch aborts the upload with code 3800 and message 27007.
        /// </summary>
        private void HandleIntegrityCheckFailure()
        {
            _errorCode = 3800;
            _errorDescription = _i18n.GetMsg(27007);
            FailUpload();
        }


        /// <summary>
        /// The scanner name stays empty unless the abort comes from a failed scan.
        /// </summary>
        private void FailUpload(string scannerName = "")
        {
            _largeXfer.AbortLargeFileUpload(_fileId, _folderId.ToString(), _fileName, _errorCode.ToString(), _errorDescription, string.Empty, false, "", scannerName);
        }

        /// <summary>
        /// The counterpart of GetFileUploadInfo: the stream is serialized, base64-encoded and
        /// encrypted into State, and BytesTransferred is set from LengthPlain. The row is matched
        /// by FileID.
        /// </summary>
        private void Serialize()
        {
            using (var ms = new MemoryStream())
            {
                var bf = new BinaryFormatter();

                bf.Serialize(ms, _fileUploadStream);
                ms.Flush();
                ms.Seek(0, SeekOrigin.Begin);

                var dmlRecord = new DMLRecord(_globals, SqlTable.INCLUDE_FILE_TRANSFERS);
                dmlRecord.AddColumn("State", _globals.objUtility.DBFieldEncrypt(Convert.ToBase64String(ms.ToArray())), false);
                dmlRecord.AddColumn("BytesTransferred", _fileUploadStream.LengthPlain, false);
                dmlRecord.DoUpdate("FileID", _fileId, false);
            }
        }

        /// <summary>
        /// An error always wins. File details are fetched only when requested, which is only for a
        /// completed upload, and folder id 0 routes to the attachment handler.
        /// </summary>
        private FileDetailsResult CreateOutput(bool includeFileDetails = false)
        {
            var result = new FileDetailsResult();

            if (_errorCode != 0)
            {
                result.SetError(_errorCode, _errorDescription, _errorCodesToErrorTypes);
            }
            else if (includeFileDetails)
            {
                result = _folderId == 0
                    ? _attachmentDetailsHandler.Handle(new AttachmentRequest(_fileId))
                    : _fileDetailsHandler.Handle(new FileRequest(_fileId));
            }

            return result;
        }

        /// <summary>
        /// Scan results are picked partly by position: the first entry feeds the primary scanner
        /// fields and the second entry the DRM fields, whatever their types. With no scan results
        /// the names and ids are empty and both completion flags are false. The DLP-completed flag
        /// needs a completed non-malware scan and no DLP violation.
        /// </summary>
        private bool FinishUpload(bool hashChecked, out string dlpViolation)
        {
            var scanResult = _scanResult.FirstOrDefault();
            var drmResult = _scanResult.ElementAtOrDefault(1);
            var scosResult = _scanResult.FirstOrDefault(r => r.ScanCompleted && r.ScanType != FileScanType.DRM_SCAN);
            dlpViolation = _scanResult.FirstOrDefault(r => r.HasViolation && r.ScanType == FileScanType.DLP_SCAN)?.ErrorDescription ?? string.Empty;
            var dlpCompleted = _scanResult.Any(r => r.ScanCompleted && r.ScanType != FileScanType.MALWARE_SCAN) && string.IsNullOrEmpty(dlpViolation);
			var result = _largeXfer.EndLargeFileUpload(_fileId, _folderId.ToString(), _fileSize, string.Empty, string.Empty, string.Empty,
                                                   _fileName, _originalUploadComment, ByteArrayUtility.Convert.ToHex(_fileUploadStream.Hash), hashChecked,
                                                   string.Empty, _fileUploadStream.Duration, false, string.Empty,
                                                   scosResult != null, dlpCompleted,
                                                   scanResult?.ScannerName ?? string.Empty, scanResult?.ScannerId ?? string.Empty, GetScanError(scanResult),
                                                   drmResult?.ScannerName ?? string.Empty, drmResult?.ScannerId ?? string.Empty, GetScanError(drmResult),
                                                   ref dlpViolation, string.Empty);
            if (!result)
            {
                // The failure reason reported by _largeXfer becomes this request's error.
                _errorCode = _largeXfer.ErrorCode;
                _errorDescription = _largeXfer.ErrorDescription;
            }

            return result;
        }

        /// <summary>
        /// Only an incomplete scan reports its description; a null or completed result gives an
        /// empty string.
        /// </summary>
        private static string GetScanError(FileScanResult result)
        {
            return result != null && !result.ScanCompleted
                       ? result.ErrorDescription
                       : string.Empty;
        }

        /// <summary>
        /// Skipped when _xferId is 0. Otherwise the status service records the end time and the
        /// final error code, which is 0 on success.
        /// </summary>
        private void EndTransferStatus()
        {
            if (_xferId != 0)
            {
                _activeTransfersUpdateService.End(_xferId, DateTime.Now, _errorCode, _errorDescription, false);
            }
        }

        /// <summary>
        /// Sets the error on both this handler and _globalEngine. The parameter is substituted into
        /// the message only when it is non-empty, so an empty file id yields the plain message.
        /// </summary>
        private void SetParameterError(int errorCode, int errorDescription, string parameter = "")
        {
            _errorCode = _globalEngine.ErrorCode = errorCode;
            _errorDescription = _globalEngine.ErrorDescription =
                    string.IsNullOrEmpty(parameter) ? _i18n.GetMsg(errorDescription) : _i18n.GetMsg(errorDescription, parameter);
        }
    }
}
