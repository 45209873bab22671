/*
 * Receives one multipart upload into a folder, or as an attachment when the folder id is 0. The
 * small "comments", "hashtype" and "hash" form fields are buffered in capped memory streams, and
 * the file part is written through a scanning upload stream. GetUploadStream is called for each
 * part: it starts a large-file upload, registers an active transfer and returns the stream,
 * recording any failure in _errorCode and _errorDescription rather than throwing. GetResult is
 * called afterwards: it checks the comment cap, the scan results and the optional integrity hash,
 * finishes or aborts the upload, ends the transfer record and builds the file details or error
 * result. The hash algorithm is read when the file part opens, so "hashtype" must arrive before
 * the file, while "hash" and "comments" may come later.
 */
namespace ValvoVex.DMZ.Application.Folders
{
    using System;
    using System.IO;
    using System.Linq;
    using System.Security.Cryptography;
    using ValvoVex.DMZ.Application.Contracts.Common;
    using ValvoVex.DMZ.Application.Contracts.Engine;
    using ValvoVex.DMZ.Application.Contracts.FileSystem;
    using ValvoVex.DMZ.Application.Contracts.Files.Scanning;
    using ValvoVex.DMZ.Application.Contracts.Folders;
    using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
    using ValvoVex.DMZ.Application.Contracts.Packages;
    using ValvoVex.DMZ.Application.Contracts.Result;
    using ValvoVex.DMZ.Application.Contracts.Result.Errors;
    using ValvoVex.DMZ.Application.Contracts.TransferStatus;
    using ValvoVex.DMZ.Application.Contracts.TransferStatus.Service;
    using ValvoVex.DMZ.ClassLib;
    using ValvoVex.DMZ.Core;
    using ValvoVex.DMZ.Core.Cryptography;

    public class FolderUploadFileHandler : IFileUploadRequestHandler<FolderRequest, Contracts.Files.FileDetailsResult>
    {
        /// <summary>
        /// Caps passed to the LimitedMemoryStream buffers for the comment, hash type and hash
        /// fields; only the comment buffer's LimitExceeded flag is checked, in GetResult.
        /// </summary>
        private const int MAX_COMMENT_LENGTH = 9030;
        private const int MAX_HASHALGORITHM_LENGTH = 64;
        private const int MAX_HASH_LENGTH = 1024;
        /// <summary>
        /// Sent as the file size when the transfer is registered, because the size is not known
        /// until the file stream has been written.
        /// </summary>
        private const int UNKNOWN_FILE_SIZE = -1;
        private readonly SILGlobals _globals;

        private readonly SILCurrentUser _currentUser;

        private readonly SILLargeXfer _largeXfer;

        private readonly ISILGetMsg _i18n;

        private readonly IRequestHandler<Contracts.Files.FileRequest, Contracts.Files.FileDetailsResult> _fileDetailsHandler;

        private readonly IRequestHandler<AttachmentRequest, Contracts.Files.FileDetailsResult> _attachmentDetailsHandler;

        private readonly IFileScannerCollectionFactory _fileScannerFactory;

        private readonly IActiveTransfersUpdateService _activeTransfersUpdateService;

        private readonly IFileSystemFactory _fileSystemFactory;

        private readonly ILogger _logger;

        /// <summary>
        /// Zero makes CreateOutput ask the attachment details handler instead of the file details
        /// handler.
        /// </summary>
        private int _folderId;

        private string? _fileName;

        private string _errorDescription = string.Empty;

        /// <summary>
        /// Filled through ref by StartLargeFileUpload; while it is null the transfer record
        /// receives an empty file id.
        /// </summary>
        private string? _fileId;

        /// <summary>
        /// Set once a file part has opened; while it is set, any further file part is rejected with
        /// error 2710.
        /// </summary>
        private Files.ScanningFileUploadWriteStream? _fileUploadStream;

        private readonly LimitedMemoryStream _commentStream;

        private readonly LimitedMemoryStream _hashAlgStream;

        private readonly LimitedMemoryStream _hashStream;

        /// <summary>
        /// Zero means no failure so far; GetResult runs its checks only while it is zero, and
        /// GetErrorType maps it for the error result.
        /// </summary>
        private int _errorCode;

        /// <summary>
        /// Cleaned "hashtype" field value, rewritten by GetHasher to a canonical name such as
        /// "SHA-256" that is later passed to EndLargeFileUpload.
        /// </summary>
        private string _hashAlgorithm;

        /// <summary>
        /// Running total of bytes reported by the upload stream's progress events, pushed to the
        /// transfer service on each event.
        /// </summary>
        private long _sendBytes;

        /// <summary>
        /// Id of the active-transfer record from InitTransferStatus; zero means none was created,
        /// and EndTransferStatus then does nothing.
        /// </summary>
        private long _xferId;

        /// <summary>
        /// Returned through ref by StartLargeFileUpload and copied into the transfer record.
        /// </summary>
        private int _folderType;

        /// <summary>
        /// True only after FinishUpload succeeds with a supplied hash that matched the computed
        /// one; reported when the transfer record is ended.
        /// </summary>
        private bool _integrityVerified;

        public FolderUploadFileHandler(
            SILGlobals globals,
            SILCurrentUser currentUser,
            SILLargeXfer largeXfer,
            ISILGetMsg i18n,
            IRequestHandler<Contracts.Files.FileRequest, Contracts.Files.FileDetailsResult> fileDetailsHandler,
            IFileScannerCollectionFactory fileScannerFactory,
            IActiveTransfersUpdateService activeTransfersUpdateService,
            IFileSystemFactory fileSystemFactory,
            ILogger logger,
            IRequestHandler<AttachmentRequest, Contracts.Files.FileDetailsResult> attachmentDetailsHandler)
        {
            this._globals = globals;
            this._currentUser = currentUser;
            this._largeXfer = largeXfer;
            this._i18n = i18n;
            this._fileDetailsHandler = fileDetailsHandler;
            this._fileScannerFactory = fileScannerFactory;
            this._activeTransfersUpdateService = activeTransfersUpdateService;
            this._fileSystemFactory = fileSystemFactory;
            this._logger = logger;
            this._attachmentDetailsHandler = attachmentDetailsHandler;
            // Each field gets its own capped buffer; GetFieldStream hands out the same instance on
            // every call, so repeated parts with the same name append to one buffer.
            this._commentStream = new LimitedMemoryStream(MAX_COMMENT_LENGTH);
            this._hashAlgStream = new LimitedMemoryStream(MAX_HASHALGORITHM_LENGTH);
            this._hashStream = new LimitedMemoryStream(MAX_HASH_LENGTH);
        }

        /// <summary>
        /// Called once for each multipart part. The folder id is stored on every call. Unrecognised
        /// fields and refused or duplicate file parts get Stream.Null, which discards whatever is
        /// written to it.
        /// </summary>
        public Stream GetUploadStream(FolderRequest request, string fieldName, string fileName)
        {
            Stream result = Stream.Null;

            this._folderId = request.Id;

            // A part with no file name is a form field, routed to its buffer by name.
            if (string.IsNullOrEmpty(fileName))
            {
                return this.GetFieldStream(fieldName);
            }

            this._sendBytes = 0;

            if (this._fileUploadStream == null)
            {
                // The cleaned name is what the upload, the transfer record and the abort or finish
                // calls all receive.
                this._fileName = SILUtility.XHTMLClean(fileName, true);

                DataFilePath? filePath = null;
                string folderPath = string.Empty;
                bool canStartUpload = this.CanStartUpload(ref filePath, ref folderPath);

                this._sendBytes = 0;
                // The transfer is registered before canStartUpload is checked, so a refused start
                // is still recorded with its error when GetResult calls EndTransferStatus.
                ActiveTransferStatusUpdateResult initTransferStatusResult = this.InitTransferStatus(folderPath, UNKNOWN_FILE_SIZE);

                if (canStartUpload)
                {
                    result = this.GetFileUploadStream(filePath!, initTransferStatusResult);
                }
                else
                {
                    // The failure is copied from _largeXfer, and Stream.Null is returned, so the
                    // file bytes are dropped and GetResult skips straight to the error output.
                    this._errorCode = this._largeXfer.ErrorCode;
                    this._errorDescription = this._largeXfer.ErrorDescription;
                }
            }
            else
            {
                this._errorCode = 2710;
                this._errorDescription = this._i18n.GetMsg(90002);
            }

            return result;
        }

        /// <summary>
        /// Field names are matched without regard to case; an empty or unknown name gets
        /// Stream.Null.
        /// </summary>
        private Stream GetFieldStream(string fieldName)
        {
            Stream result = Stream.Null;
            if (!string.IsNullOrEmpty(fieldName))
            {
                switch (fieldName.ToLower())
                {
                    case "comments":
                        result = this._commentStream;
                        break;
                    case "hashtype":
                        result = this._hashAlgStream;
                        break;
                    case "hash":
                        result = this._hashStream;
                        break;
                }    
            }

            return result;
        }

        /// <summary>
        /// StartLargeFileUpload fills _fileId, filePath, folderPath and _folderType through ref;
        /// the local type, description, status and errorDescription outputs are not used
        /// afterwards. On failure the caller reads the error from _largeXfer.
        /// </summary>
        private bool CanStartUpload(ref DataFilePath? filePath, ref string folderPath)
        {
            string type = string.Empty;
            string description = string.Empty;
            string status = string.Empty;
            string errorDescription = string.Empty;

            return this._largeXfer.StartLargeFileUpload(
                this._folderId.ToString(),
                false,
                this._fileName!,
                0,
                SILDBWrap.DateTimeToSNIFormat(DateTime.Now),
                this._globals.AgentBrand,
                this._globals.AgentVersion,
                this._currentUser.IPAddress,
                string.Empty,
                ref this._fileId!,
                ref errorDescription,
                ref filePath!,
                ref type,
                ref description,
                ref folderPath,
                ref status,
                ref this._folderType);
        }

        /// <summary>
        /// Only the "hashtype" bytes buffered so far are seen here; if none arrived, no integrity
        /// algorithm is created. An algorithm that throws or is not recognised sets error 2850 and
        /// returns Stream.Null, leaving _fileUploadStream null.
        /// </summary>
        private Stream GetFileUploadStream(DataFilePath filePath, IHasErrorResult initTransferStatusResult)
        {
            this._hashAlgorithm = GetCleanStringFromStream(this._hashAlgStream);

            HashAlgorithm? integrityAlg = null;
            if (!string.IsNullOrEmpty(this._hashAlgorithm))
            {
                try
                {
                    integrityAlg = this.GetHasher();
                }
                catch (Exception ex)
                {
                    this._errorCode = 2850;
                    this._errorDescription = ex.Message;
                    return Stream.Null;
                }

                if (integrityAlg == null)
                {
                    // Unknown hash type
                    this._errorCode = 2850;
                    this._errorDescription = "Unknown or unsupported hashing algorithm " + this._hashAlgorithm;
                    return Stream.Null;
                }
            }

            this._fileUploadStream = new Files.ScanningFileUploadWriteStream(
                this._fileName!,
                filePath,
                this._fileScannerFactory,
                integrityAlg,
                this._fileSystemFactory);

            // Progress and completion handlers are attached only when the transfer record was
            // created; otherwise the upload still goes ahead and the failure is only logged.
            if (initTransferStatusResult.IsSuccessful)
            {
                this._fileUploadStream!.UpdateFileTransfer += this.UpdateFileTransferProgressStatus!;
                this._fileUploadStream!.EndFileTransfer += this.NotifyFileTransfered!;
            }
            else
            {
                this._logger.LogMessage(LogLev.ERROR, initTransferStatusResult.Error.Description);
            }

            return this._fileUploadStream!;
        }

        /// <summary>
        /// Detaches both handlers when the transfer ends, so no further progress reaches the
        /// transfer service from this stream.
        /// </summary>
        private void NotifyFileTransfered(object sender, EventArgs e)
        {
            this._fileUploadStream!.UpdateFileTransfer -= this.UpdateFileTransferProgressStatus!;
            this._fileUploadStream.EndFileTransfer -= this.NotifyFileTransfered!;
        }

        private void UpdateFileTransferProgressStatus(
            object sender,
            Files.EventArgs.UpdateActiveTransferEventArgs e)
        {
            // Example: two events of 4096 bytes push totals of 4096 and then 8192.
            this._sendBytes += e.SentBytes;

            this._activeTransfersUpdateService.Update(this._xferId, this._sendBytes);
        }

        /// <summary>
        /// Runs its checks only when no error was recorded while opening streams, in this order:
        /// comment overflow, then blocking scans, then hash comparison and finishing.
        /// EndTransferStatus runs on every path, before the output is built.
        /// </summary>
        public Contracts.Files.FileDetailsResult GetResult()
        {
            if (this._errorCode == 0)
            {
                if (this._commentStream.LimitExceeded)
                {
                    this.HandleCommentLimitExceeded();
                }
                else
                {
                    string comments = GetCleanStringFromStream(this._commentStream);
                    string inputHash = GetCleanStringFromStream(this._hashStream);

                    if (this._fileUploadStream != null)
                    {
                        var scanResults = this._fileUploadStream.GetScanResults();
                        // Only the first blocking scan result is reported and used for the abort.
                        var failedScan = scanResults.FirstOrDefault(this.IsFailedScan);
                        if (failedScan != null)
                        {
                            this.HandleFailedScan(failedScan);
                        }
                        else
                        {
                            this.HandleResult(inputHash, comments, scanResults);
                        }
                    }
                    else
                    {
                        // Reached when no file part opened an upload stream during the request.
                        this._errorCode = 3977;
                        this._errorDescription = this._i18n.GetMsg(90009);
                    }
                }
            }

            this.EndTransferStatus();

            return this.CreateOutput();
        }

        private void HandleCommentLimitExceeded()
        {
            this._errorCode = 2850;
            this._errorDescription = this._i18n.GetMsg(90000);
            this.FailUpload();
        }

        private void HandleFailedScan(FileScanResult failedScan)
        {
            this._errorCode = failedScan.ErrorCode;
            // Code 6100 gets a localized prefix before the scanner's own text; other codes pass
            // the scanner's description through unchanged.
            this._errorDescription = this._errorCode == 6100 ?
                        this._i18n.GetMsg(90001) + ": " + failedScan.ErrorDescription :
                        failedScan.ErrorDescription;
            this.FailUpload(failedScan.ScannerName);
        }

        private void HandleIntegrityCheckFailure()
        {
            // The flag is cleared before aborting, so the transfer record is ended as unverified
            // with code 3800.
            this._integrityVerified = false;
            this._errorCode = 3800;
            this._errorDescription = this._i18n.GetMsg(27007);
            this.FailUpload();
        }

        private Contracts.Files.FileDetailsResult CreateOutput()
        {
            var result = new Contracts.Files.FileDetailsResult();

            if (this._errorCode == 0)
            {
                // A folder id of 0 looks up the stored file as an attachment, and any other id as
                // a folder file, both by the file id from StartLargeFileUpload.
                result = this._folderId == 0 ?
                    this._attachmentDetailsHandler.Handle(new AttachmentRequest(this._fileId)) :
                    this._fileDetailsHandler.Handle(new Contracts.Files.FileRequest(this._fileId!));
            }
            else
            {
                // Codes not listed in GetErrorType, such as those copied from _largeXfer, become
                // ErrorType.None.
                result.SetError(GetErrorType(this._errorCode), this._errorDescription, this._errorCode);
            }

            return result;
        }

        /// <summary>
        /// Returns the hex of the stream's integrity hash, or an empty string when the stream
        /// returns none.
        /// </summary>
        private string CalculateHash()
        {
            var hash = this._fileUploadStream!.GetIntegrityHash();
            var hex = string.Empty;

            if (hash != null)
            {
                hex = ByteArrayUtility.Convert.ToHex(hash);
            }

            return hex;
        }

        private void HandleResult(
            string inputHash,
            string comments,
            System.Collections.Generic.ICollection<FileScanResult> scanResults)
        {
            string calculatedHash = this.CalculateHash();
            // Verification is on only when a hash was computed. The client's "hash" value must
            // then match, ignoring case, so "AB12" matches "ab12". With verification off, any
            // "hash" value is ignored and the upload is finished.
            var hashVerificationEnabled = !string.IsNullOrEmpty(calculatedHash);

            if (!hashVerificationEnabled || string.Equals(calculatedHash, inputHash, StringComparison.CurrentCultureIgnoreCase))
            {
                if (!this.FinishUpload(comments, scanResults, hashVerificationEnabled, out string dlpViolation))
                {
                    // The upload is not aborted on this path; only the error from _largeXfer is
                    // recorded for the output and the transfer record.
                    this._errorCode = this._largeXfer.ErrorCode;
                    this._errorDescription = this._largeXfer.ErrorDescription;

                    // The attempt to check the received file into storage failed.
                    // Client will receive the appropriate exception message.
                    return;
                }

                // Integrity verified if a comparative hash was given.
                this._integrityVerified = hashVerificationEnabled;
            }
            else
            {
                this.HandleIntegrityCheckFailure();
            }
        }

        /// <summary>
        /// Accepts each name with or without the hyphen, in any case. For example, "Sha-384"
        /// lowercases to "sha-384", selects SHA384 and is stored as "SHA-384". Anything else, such
        /// as "md5", returns null, which GetFileUploadStream reports as unsupported.
        /// </summary>
        private HashAlgorithm? GetHasher()
        {
            if (!string.IsNullOrEmpty(this._hashAlgorithm))
            {
                Hashing.HashAlgorithms algorithmId;
                switch (this._hashAlgorithm.ToLower())
                {
                    case "sha1":
                    case "sha-1":
                        algorithmId = Hashing.HashAlgorithms.SHA1;
                        this._hashAlgorithm = "SHA-1";
                        break;

                    case "sha256":
                    case "sha-256":
                        algorithmId = Hashing.HashAlgorithms.SHA256;
                        this._hashAlgorithm = "SHA-256";
                        break;

                    case "sha384":
                    case "sha-384":
                        algorithmId = Hashing.HashAlgorithms.SHA384;
                        this._hashAlgorithm = "SHA-384";
                        break;

                    case "sha512":
                    case "sha-512":
                        algorithmId = Hashing.HashAlgorithms.SHA512;
                        this._hashAlgorithm = "SHA-512";
                        break;

                    default:
                        return null;
                }

                return Hashing.GetHashObject(algorithmId);
            }

            return null;
        }

        /// <summary>
        /// A completed scan blocks only when it is an antivirus scan with a violation; a
        /// custom-scan violation does not block here and reaches EndLargeFileUpload as dlpViolation
        /// instead. A scan that did not complete blocks according to InstDLPBlockOnError for custom
        /// scans and InstAVBlockOnError for every other type.
        /// </summary>
        private bool IsFailedScan(FileScanResult result)
        {
            if (result.ScanCompleted)
            {
                return result.ScanType == FileScanType.AntivirusScan && result.HasViolation;
            }

            return result.ScanType != FileScanType.CustomScan ?
                SILUtility.IntToBool(this._currentUser.InstAVBlockOnError) :
                SILUtility.IntToBool(this._currentUser.InstDLPBlockOnError);
        }

        private static ErrorType GetErrorType(int errorCode)
        {
            switch (errorCode)
            {
                case 2092:
                    return ErrorType.InsufficientStorage;

                case 2710:
                case 2850:
                case 3800:
                    return ErrorType.BadRequest;

                case 3977:
                    return ErrorType.Conflict;

                case 2056:
                    return ErrorType.Forbidden;

                case 2102:
                case 2982:
                case 6100:
                case 6102:
                case 6150:
                    return ErrorType.UnprocessableEntity;

                default:
                    return ErrorType.None;
            }
        }

        /// <summary>
        /// The first and second scan results fill the primary and secondary scanner arguments, and
        /// a scan error is passed only for a scan that did not complete. avScanned needs any
        /// completed non-custom scan. customScanned needs any completed non-antivirus scan and no
        /// custom-scan violation.
        /// </summary>
        private bool FinishUpload(
            string comments,
            System.Collections.Generic.ICollection<FileScanResult> scanResults,
            bool integrityVerified,
            out string dlpViolation)
        {
            var primaryScanResult = scanResults.FirstOrDefault();
            var secondaryScan = scanResults.ElementAtOrDefault(1);
            var avScanned = scanResults.Any(r => r.ScanCompleted && r.ScanType != FileScanType.CustomScan);

            // Takes the description of the first custom scan reporting a violation, or empty when
            // there is none.
            dlpViolation = scanResults.FirstOrDefault(r => r.HasViolation && r.ScanType == FileScanType.CustomScan)?.ErrorDescription ?? string.Empty;

            var customScanned = scanResults.Any(r => r.ScanCompleted && r.ScanType != FileScanType.AntivirusScan) && string.IsNullOrEmpty(dlpViolation);

            // Sends the plain length, the hex of the stream's hash, the transfer duration and the
            // canonical algorithm name; dlpViolation goes by ref and may be changed by the call
            // before being returned through out.
            return this._largeXfer.EndLargeFileUpload(
                this._fileId!,
                this._folderId.ToString(),
                this._fileUploadStream!.LengthPlain,
                string.Empty,
                string.Empty,
                string.Empty,
                this._fileName!,
                comments,
                ByteArrayUtility.Convert.ToHex(this._fileUploadStream.Hash!),
                integrityVerified,
                string.Empty,
                this._fileUploadStream.Duration,
                false,
                string.Empty,
                avScanned,
                customScanned,
                primaryScanResult?.ScannerName ?? string.Empty,
                primaryScanResult?.ScannerId ?? string.Empty,
                GetScanError(primaryScanResult),
                secondaryScan?.ScannerName ?? string.Empty,
                secondaryScan?.ScannerId ?? string.Empty,
                GetScanError(secondaryScan),
                ref dlpViolation,
                this._hashAlgorithm);
        }

        /// <summary>
        /// A scanner name is passed only from HandleFailedScan; the error code is sent as a decimal
        /// string.
        /// </summary>
        private void FailUpload(string scannerName = "")
        {
            this._largeXfer.AbortLargeFileUpload(
                this._fileId!,
                this._folderId.ToString(),
                this._fileName!,
                this._errorCode.ToString(),
                this._errorDescription,
                string.Empty,
                false,
                string.Empty,
                scannerName);
        }

        /// <summary>
        /// A scan that completed yields an empty string, even if it found a violation.
        /// </summary>
        private static string GetScanError(FileScanResult? result)
        {
            if (result != null && !result.ScanCompleted)
            {
                return result.ErrorDescription;
            }

            return string.Empty;
        }

        private static string GetCleanStringFromStream(Stream stream)
        {
            // The buffer's position is at its end after being written, so it is rewound before
            // reading; StreamReader decodes as UTF-8 by default, and the text is then
            // XHTML-cleaned.
            stream.Seek(0, SeekOrigin.Begin);
            return SILUtility.XHTMLClean(new StreamReader(stream).ReadToEnd(), true);
        }

        private ActiveTransferStatusUpdateResult InitTransferStatus(string filePath, long fileSize)
        {
            // Registers an upload with 0 bytes sent and the given size, and writes the new record
            // id into _xferId through out; the filePath argument receives the folder path from
            // GetUploadStream.
            return this._activeTransfersUpdateService.Init(
                out this._xferId,
                SystemSettings.NodeID,
                TransferDirectionEnum.Upload,
                this._currentUser.OrgID,
                this._currentUser.ID,
                this._currentUser.LoginName,
                this._currentUser.Realname,
                this._currentUser.IPAddress,
                DateTime.Now,
                0,
                fileSize,
                this._fileId ?? string.Empty,
                this._fileName!,
                this._folderId.ToString(),
                filePath ?? string.Empty,
                this._folderType,
                this._globals.AgentBrand,
                this._globals.AgentVersion,
                TransferModuleEnum.WebClient);
        }

        private void EndTransferStatus()
        {
            // Ends the record with the final error code, description and integrity flag, so
            // failures are recorded as well as successes.
            if (this._xferId != 0)
            {
                this._activeTransfersUpdateService.End(
                    this._xferId,
                    DateTime.Now,
                    this._errorCode,
                    this._errorDescription,
                    this._integrityVerified);
            }
        }
    }
}
