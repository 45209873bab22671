/*
 * Serves a single file download. It checks that the file can be looked up, starts a large-file
 * download record, registers an active transfer and hands the caller a decrypting stream over the
 * stored file. Per-download state lives in instance fields between Handle and LogResult, so one
 * instance serves one download, and LogResult must follow once streaming ends or fails. While the
 * stream is read, its progress events add up the sent bytes and push the total to the active
 * transfers service. Disposing the stream raises its end event, which unsubscribes both handlers.
 * A failure at any stage is recorded as an aborted download and a failed transfer.
 */
using System;
using System.Collections.Generic;
using System.IO;
using ValvoVex.DMZ.Application.Contracts.Common;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.TransferStatus;
using ValvoVex.DMZ.Application.Contracts.TransferStatus.Service;
using ValvoVex.DMZ.Application.Contracts.Users;
using ValvoVex.DMZ.Application.Files.EventArgs;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.Cryptography;

namespace ValvoVex.DMZ.Application.Files
{
    public class FileDownloadHandler : IFileDownloadRequestHandler<FileDownloadRequest, DownloadFileResult>
    {
        private readonly SILGlobals _globals;
        private readonly SILCurrentUser _currentUser;
        private readonly SILLargeXfer _largeXfer;
        private readonly IFileEngine _fileEngine;
        private readonly IGlobalEngine _globalEngine;
        private readonly IActiveTransfersUpdateService _activeTransfersUpdateService;
        private readonly IFileSystemFactory _fileSystemFactory;
        private readonly ILogger _logger;

        /// <summary>
        /// Values captured in Handle and StartDownload and reused by the progress handlers,
        /// LogResult and the report methods.
        /// </summary>
        private string _filePublicLinkId;
        private int _folderType;
        /// <summary>
        /// Running total of bytes read from _stream, reset for each started download.
        /// </summary>
        private long _sendBytes;
        private long _xferId;
        private string _fileId;
        private string _folderId;
        private bool _isMultipleFileDownload;
        private string _notificationId;
        private FileTransferStream _stream;

        public FileDownloadHandler(SILGlobals globals,
            SILCurrentUser currentUser, SILLargeXfer largeXfer,
            IFileEngine fileEngine, IGlobalEngine globalEngine, 
            IActiveTransfersUpdateService activeTransfersUpdateService,
            IFileSystemFactory fileSystemFactory,
            ILogger logger)
        {
            _globals = globals;
            _currentUser = currentUser;
            _largeXfer = largeXfer;
            _fileEngine = fileEngine;
            _globalEngine = globalEngine;
            _activeTransfersUpdateService = activeTransfersUpdateService;
            _fileSystemFactory = fileSystemFactory;
            _logger = logger;
        }

        public DownloadFileResult Handle(FileDownloadRequest request)
        {
            var result = new DownloadFileResult();
            // The file is looked up with the public link id, if any, before any download record is
            // made. A failure here goes straight to ReportDownloadFail with an empty folder id.
            FileDetailsResult fileDetailsResult = GetFileDetails(new PublicLinkFileRequest(request.Id)
                { PublicLinkId = request.PublicLinkId });
            if (fileDetailsResult.IsSuccessful)
            {
                _fileId = request.Id;
                _filePublicLinkId = request.PublicLinkId;
                _isMultipleFileDownload = request.IsMultipleFileDownload;

                DataFilePath filePath = null;
                // StartDownload fills filePath and also sets _folderId, _notificationId and
                // _folderType.
                bool downloadStarted = StartDownload(ref filePath);
                // Runs after StartDownload because it reads _folderType. It runs even when the
                // download did not start, so ReportDownloadFail has an _xferId to end.
                var transferStatusUpdateResult = InitTransferStatus(fileDetailsResult.File);
                if (downloadStarted)
                {
                    _sendBytes = 0;

                    // The stream is not disposed here; it goes to the caller through
                    // result.FileStream, and disposing it later sets the end time used by
                    // ReportDownloadSuccess.
                    _stream = FileTransferStream.OpenForDecryption(filePath, _fileSystemFactory);
                    result.Filename = fileDetailsResult.File.Name;
                    result.OriginalFilename = fileDetailsResult.File.OriginalFilename;
                    result.FileSize = fileDetailsResult.File.Size;
                    result.Hash = fileDetailsResult.File.Hash;
                    result.FileStream = _stream;

                    // Progress is tracked only when the active transfer was registered; otherwise
                    // the download still goes ahead and the reason is logged at debug level.
                    if (transferStatusUpdateResult.IsSuccessful)
                    {
                        _stream.UpdateFileTransfer += UpdateFileTransferProgressStatus;
                        _stream.EndFileTransfer += NotifyFileTransfered;
                    }
                    else
                    {
                        _logger.LogMessage(LogLev.debug, transferStatusUpdateResult.Error.Description);
                    }
                }
                else
                {
                    // The code and description come from _largeXfer, and GetErrorType maps the
                    // code to an ErrorType.
                    result.Error = new Contracts.Result.Errors.Error
                    {
                        Description = _largeXfer.ErrorDescription,
                        ErrorType = GetErrorType(_largeXfer.ErrorCode),
                        ErrorCode = _largeXfer.ErrorCode
                    };

                    ReportDownloadFail(_largeXfer.ErrorCode, _largeXfer.ErrorDescription, _fileId, _folderId);
                }
            }
            else
            {
                result.Error = fileDetailsResult.Error;
                ReportDownloadFail(result.Error.ErrorCode, result.Error.Description, request.Id, string.Empty);
            }

            return result;
        }

        /// <summary>
        /// Raised from the stream's Dispose; removing both handlers stops any further updates to
        /// the transfer once it has ended.
        /// </summary>
        private void NotifyFileTransfered(object sender, System.EventArgs e)
        {
            _stream.UpdateFileTransfer -= UpdateFileTransferProgressStatus;
            _stream.EndFileTransfer -= NotifyFileTransfered;
        }

        /// <summary>
        /// Adds each chunk to the running total and sends the total. For example, reads of 4096 and
        /// then 1000 bytes post 4096 and then 5096.
        /// </summary>
        private void UpdateFileTransferProgressStatus(object sender, UpdateActiveTransferEventArgs e)
        {
            _sendBytes += e.SentBytes;
            _activeTransfersUpdateService.Update(_xferId, _sendBytes);
        }

        /// <summary>
        /// A null exception records success and returns the description from EndLargeFileDownload.
        /// An exception instead aborts the download with code 200 and the exception message, and an
        /// empty string is returned.
        /// </summary>
        public string LogResult(Exception ex)
        {
            string downloadErrorDescription = "";
            if (ex == null)
            {
                downloadErrorDescription = ReportDownloadSuccess();
            }
            else
            {
                ReportDownloadFail(200, ex.Message, _fileId, _folderId);
            }
            return downloadErrorDescription;
        }

        private static ErrorType GetErrorType(int errorCode)
        {
            // Codes 2058, 2062, 2104, 2105 and 3970 map to Validation; every other code maps to
            // Other.
            switch (errorCode)
            {
                case 2058:
                case 2062:
                case 2104:
                case 2105:
                case 3970:
                    return ErrorType.Validation;
            }
            return ErrorType.Other;
        }

        private bool StartDownload(ref DataFilePath filePath)
        {
            string encFilename;
            int rFolderID = 0;
            string rFileOwner = string.Empty;
            string rfnum = string.Empty;
            string rLogStatus = string.Empty;
            string rOwnerRealname = string.Empty;
            string rOwnerEmail = string.Empty;

            // Of the out values, only the file path, folder id, notification id and folder type
            // are kept.
            var downloadStarted = _largeXfer.StartLargeFileDownload(_fileId, string.Empty,
                _globals.AgentBrand, _globals.AgentVersion,
                _currentUser.IPAddress, _currentUser.Username,
                out rFolderID, out rFileOwner, out encFilename,
                out filePath, out rfnum, out _notificationId,
                out rLogStatus, out rOwnerRealname, out rOwnerEmail, out _folderType,
                _filePublicLinkId);
            _folderId = rFolderID.ToString();
            return downloadStarted;
        }

        private string ReportDownloadSuccess()
        {
            string downloadErrorDescription = string.Empty;
            // Duration is read from _stream and is 0 unless the stream was disposed before this
            // call.
            _largeXfer.EndLargeFileDownload(_fileId, _folderId,
                _globals.AgentBrand, _globals.AgentVersion, 
                logStatus: string.Empty, sendNotification: true,
                pszNotifyAddr: string.Empty,
                durationInSeconds: _stream.Duration,
                fileType: string.Empty,
                pszErrorDescription: out downloadErrorDescription,
                fIsMultipleFileDownload: _isMultipleFileDownload,
                _filePublicLinkId);
            // Closes the active transfer as successful with error code 0.
            _activeTransfersUpdateService.End(_xferId, DateTime.Now, 0, string.Empty, true);
            return downloadErrorDescription;
        }

        /// <summary>
        /// Aborts the large-file download with the error text and code, then ends the active
        /// transfer under _xferId as failed.
        /// </summary>
        private void ReportDownloadFail(int errorCode, string errorDescription, string fileId, string folderId)
        {
            _largeXfer.AbortLargeFileDownload(fileId, folderId,
                _globals.AgentBrand, _globals.AgentVersion, 
                dtePfn: errorDescription, sendNotification: true,
                pszNotifyAddr: string.Empty,
                errorCode.ToString());
            _activeTransfersUpdateService.End(_xferId, DateTime.Now, errorCode, errorDescription, false);
        }

        private ActiveTransferStatusUpdateResult InitTransferStatus(FileDto file)
        {
            // Registers a download transfer and writes its id into _xferId; the parent folder is
            // derived from the file's path.
            return _activeTransfersUpdateService.Init(
                out _xferId,
                0,
                TransferDirectionEnum.Download,
                _currentUser.OrgID,
                _currentUser.ID,
                _currentUser.LoginName,
                _currentUser.Realname,
                _currentUser.IPAddress,
                DateTime.Now,
                0, 
                file.Size,
                file.Id,
                file.Name,
                file.FolderID,
                SILUtility.GetParentFolder(file.Path),
                _folderType,
                _globals.AgentBrand,
                _globals.AgentVersion,
                TransferModuleEnum.DownloadFile);
        }

        private FileDetailsResult GetFileDetails(PublicLinkFileRequest message)
        {
            // Codes 2058 and 2020 are reported as Permission for a failed lookup.
            var errorDictionary =
                new Dictionary<int, ErrorType>
                {
                    { 2058, ErrorType.Permission },
                    { 2020, ErrorType.Permission }
                };

            FileDetailsResult result = new FileDetailsResult();
            SILFile file = _fileEngine.FileGetDetailsInternal(message.Id, message.PublicLinkId);
            // A null file is the failure signal; the code and description are then read from the
            // global engine.
            if(file == null)
            {
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, errorDictionary);
                return result;
            }
            // AutoMapper's static Mapper converts the engine's SILFile into the FileDto used by
            // Handle.
            result.File = AutoMapper.Mapper.Map<FileDto>(file);
            return result;
        }
    }
}
