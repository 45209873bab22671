/*
 * Opens a resumable upload from the form fields of a multipart request. GetUploadStream is called
 * per field and hands back a size-capped buffer for the comments, name and size fields, or
 * Stream.Null for anything else, so those bytes are discarded. GetResult must then run once to
 * read the buffers. It validates the name and resumes an existing matching upload when one is
 * found. Otherwise it checks the comment size, starts a large-file upload, registers it as an
 * active transfer and writes a transfer log row. All progress lives in instance fields, so one
 * instance serves one upload.
 */
namespace ValvoVex.DMZ.Application.Folders
{
    using System;
    using System.IO;
    using ValvoVex.DMZ.Application.Contracts.Common;
    using ValvoVex.DMZ.Application.Contracts.Engine;
    using ValvoVex.DMZ.Application.Contracts.Files;
    using ValvoVex.DMZ.Application.Contracts.FileSystem;
    using ValvoVex.DMZ.Application.Contracts.Folders;
    using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
    using ValvoVex.DMZ.Application.Contracts.Result;
    using ValvoVex.DMZ.Application.Contracts.Result.Errors;
    using ValvoVex.DMZ.Application.Contracts.TransferStatus;
    using ValvoVex.DMZ.Application.Contracts.TransferStatus.Service;
    using ValvoVex.DMZ.ClassLib;
    using ValvoVex.DMZ.Core;
    using ValvoVex.DMZ.Crosscutting.Contracts;

    public class ResumableUploadFileInitHandler : IFileUploadRequestHandler<FolderRequest, ResumableFileUploadResult>
    {
        /// <summary>
        /// Byte caps for the three field buffers; they count bytes written, not characters, so a
        /// comment in multi-byte characters reaches the 9030 cap with fewer characters.
        /// </summary>
        private const int MAX_COMMENT_LENGTH = 9030;
        private const int MAX_NAME_LENGTH = 256;
        private const int MAX_SIZE_LENGTH = 256;

        private readonly SILGlobals _globals;
        private readonly SILCurrentUser _currentUser;
        private readonly SILLargeXfer _largeXfer;
        private readonly IActiveTransfersUpdateService _activeTransfersUpdateService;
        private readonly IResumableUploadConfigurationProvider _resumableUploadConfigurationProvider;
        private readonly ISILGetMsg _i18n;

        /// <summary>
        /// Filled by StartLargeFileUpload through ref and passed on to the transfer status; it
        /// stays empty on the resume path.
        /// </summary>
        private string _folderPath = "";
        /// <summary>
        /// Either the ID of a matching file found by CheckIsFileExists or the new ID returned
        /// through ref by StartLargeFileUpload; it is sent back to the client as FileId.
        /// </summary>
        private string _fileId;
        private string _comment = "";
        /// <summary>
        /// Set by the active transfers service in InitTransferStatus and stored in the transfer log
        /// row, so InitTransferStatus must run before CreateUploadInfo.
        /// </summary>
        private long _xferId;
        private int _folderId;
        private long _fileSize;
        /// <summary>
        /// Bytes already received for a resumed file; it stays 0 for a new upload, so the client
        /// starts from the beginning.
        /// </summary>
        private long _actualFileSize;
        private string _fileName;
        private string _errorDescription = string.Empty;
        /// <summary>
        /// Zero means success; CreateOutput turns any other value into an error through
        /// GetErrorType.
        /// </summary>
        private int _errorCode;
        private int _folderType;

        private readonly LimitedMemoryStream _commentStream;
        private readonly LimitedMemoryStream _nameStream;
        private readonly LimitedMemoryStream _sizeStream;
        
        public ResumableUploadFileInitHandler(SILGlobals globals,
            SILCurrentUser currentUser,
            SILLargeXfer largeXfer,
            IActiveTransfersUpdateService activeTransfersUpdateService,
            IResumableUploadConfigurationProvider resumableUploadConfigurationProvider,
            ISILGetMsg i18n)
        {
            _globals = globals;
            _currentUser = currentUser;
            _largeXfer = largeXfer;
            _activeTransfersUpdateService = activeTransfersUpdateService;
            _resumableUploadConfigurationProvider = resumableUploadConfigurationProvider;
            _i18n = i18n;

            _commentStream = new LimitedMemoryStream(MAX_COMMENT_LENGTH);
            _nameStream = new LimitedMemoryStream(MAX_NAME_LENGTH);
            _sizeStream = new LimitedMemoryStream(MAX_SIZE_LENGTH);
        }

        public Stream GetUploadStream(FolderRequest request, string fieldName, string fileName)
        {
            // GetResult relies on this call having happened at least once, since _folderId
            // otherwise stays 0 for the later queries.
            _folderId = request.Id;
            return GetFieldStream(fieldName);
        }

        private Stream GetFieldStream(string fieldName)
        {
            var result = Stream.Null;

            if (!string.IsNullOrEmpty(fieldName))
            {
                // Matching is case-insensitive; an empty or unknown field name gets Stream.Null,
                // which discards whatever is written to it.
                switch (fieldName.ToLower())
                {
                    case "comments":
                        result = _commentStream;
                        break;

                    case "name":
                        result = _nameStream;
                        break;

                    case "size": 
                        result = _sizeStream;
                        break;
                }
            }

            return result;
        }

        public ResumableFileUploadResult GetResult()
        {
            // A missing or unparsable size leaves _fileSize at 0, because TryParse writes 0 on
            // failure, and that 0 is passed on to the upload start.
            long.TryParse(GetCleanStringFromStream(_sizeStream), out _fileSize);

            _fileName = GetCleanStringFromStream(_nameStream);

            if (!CheckIsValidFileName())
            {
                return CreateOutput();
            }

            // A match resumes the earlier upload. _errorCode is still 0, so the output carries the
            // stored file ID and the bytes already transferred, and no new upload is started and
            // no comment check is made.
            if (CheckIsFileExists())
            {
                return CreateOutput();
            }
            
            _comment = GetCleanStringFromStream(_commentStream);
            
            // The comment is checked only when a fresh upload is needed; a truncated comment is
            // rejected rather than saved in part.
            if (CheckIsCommentLimitExceeded())
            {
                return CreateOutput();
            }

            // Order matters: StartLargeFileUpload supplies _fileId, _folderPath and _folderType
            // for InitTransferStatus, which in turn supplies _xferId for the log row.
            if (CanStartUpload())
            {
                InitTransferStatus();
                CreateUploadInfo();
                return CreateOutput();
            }

            // On refusal the large-transfer component's own error code and text are returned, and
            // GetErrorType picks their category; for example, 3800 becomes Validation.
            _errorCode = _largeXfer.ErrorCode;
            _errorDescription = _largeXfer.ErrorDescription;
            return CreateOutput();
        }

        private bool CheckIsCommentLimitExceeded()
        {
            if (!_commentStream.LimitExceeded)
            {
                return false;
            }

            //2850 Draft comments exceeded maximum size. #
            _errorCode = 2850;
            //The limit of %1 characters for comments here has been exceeded. #
            _errorDescription = _i18n.GetMsg(90000);
            return true;
        }

        private static string GetCleanStringFromStream(Stream stream)
        {
            // Writing leaves the position at the end, so without rewinding, ReadToEnd would return
            // an empty string.
            stream.Seek(0, SeekOrigin.Begin);
            return SILUtility.XHTMLClean(new StreamReader(stream).ReadToEnd(), true);
        }

        private bool CheckIsValidFileName()
        {
            if (!string.IsNullOrEmpty(_fileName) && _globals.objUtility.IsValidFilename(_fileName))
            {
                return true; //Everything is ok, ignore next checks.
            }

            //Filename is missing 30063 Invalid filename. #
            _errorCode = 2102;
            // Both an empty name and a name that IsValidFilename rejects end here with code 2102,
            // which GetErrorType maps to WrongParameter.
            _errorDescription = _i18n.GetMsg(30063);
            return false;
        }

        private bool CheckIsFileExists()
        {
            var fileTableName = EnumExtensions.GetTableNameAttribute(SqlTable.XFile);
            var transferTableName = EnumExtensions.GetTableNameAttribute(SqlTable.XferLog);
            // Looks for a file with this exact original name, uploaded by the current user into
            // this folder, whose Deleted column is 2. The inner join on XferLog means only files
            // that already have a transfer log row can match, and BytesTransferred comes from that
            // row.
            var query = new SQLBasicBuilder(_globals.objWrap, SqlTable.XFile)
                .AddColumnToSelect(SqlTable.XFile, "InstID")
                .AddColumnToSelect(SqlTable.XFile, "ID")
                .AddInnerJoin(SqlTable.XferLog, fileTableName + ".ID=" + transferTableName + ".FileID")
                .AddColumnToSelect(SqlTable.XferLog, "XferID")
                .AddColumnToSelect(SqlTable.XferLog, "BytesTransferred")
                .AddAndColumnEqualsToWhere(SqlTable.XFile, "OriginalFilename", _fileName)
                .AddAndColumnEqualsToWhere(SqlTable.XFile, "UploadUsername", _currentUser.Username)
                .AddAndColumnEqualsToWhere(SqlTable.XFile, "FolderID", _folderId)
                .AddAndColumnEqualsToWhere(SqlTable.XFile, "Deleted", 2)
                .SelectQueryRow();
            if (query == null)
            {
                return false;
            }
            
            _fileId = query["ID"];
            // long.Parse throws if BytesTransferred is not numeric text.
            _actualFileSize = long.Parse(query["BytesTransferred"]);

            return true;

        }

        private void CreateUploadInfo()
        {
            // Links the file to the new transfer ID; the comment is stored through DBFieldEncrypt
            // rather than as plain text.
            var xferLogRecord = new DMLRecord(_globals, SqlTable.XferLog);
            xferLogRecord.AddColumn("FileID", _fileId);
            xferLogRecord.AddColumn("Comment", _globals.objUtility.DBFieldEncrypt(_comment));
            xferLogRecord.AddColumn("XferID", _xferId);
            xferLogRecord.DoInsert();
        }

        private void InitTransferStatus()
        {
            // Registers an upload on this node for the Draft module with 0 of _fileSize bytes
            // transferred so far; the null checks turn a missing file ID or path into an empty
            // string.
            _activeTransfersUpdateService.Init(out _xferId,
                SystemSettings.NodeID,
                TransferDirectionEnum.Upload,
                _currentUser.OrgID,
                _currentUser.ID,
                _currentUser.LoginName,
                _currentUser.Realname,
                _currentUser.IPAddress,
                DateTime.Now,
                0,
                _fileSize,
                _fileId ?? "",
                _fileName,
                _folderId.ToString(),
                _folderPath ?? "",
                _folderType,
                _globals.AgentBrand,
                _globals.AgentVersion,
                TransferModuleEnum.Draft);
        }

        private bool CanStartUpload()
        {
            // Among the ref results, only _fileId, _folderPath and _folderType go into fields; the
            // other ref values stay local to this call.
            string uploadRealname = "";
            string uploadEmail = "";
            string uploadComment = "";
            string uploadReturnReceipt = "";
            string fileID = "";
            DataFilePath path = null;
            return _largeXfer.StartLargeFileUpload(_folderId.ToString(),
                false,
                _fileName,
                _fileSize,
                SILDBWrap.DateTimeToSNIFormat(DateTime.Now),
                _globals.AgentBrand,
                _globals.AgentVersion,
                _currentUser.IPAddress,
                string.Empty,
                ref _fileId,
                ref uploadReturnReceipt,
                ref path,
                ref uploadRealname,
                ref uploadEmail,
                ref _folderPath,
                ref uploadComment, 
                ref _folderType);
        }

        private ResumableFileUploadResult CreateOutput()
        {
            var result = new ResumableFileUploadResult();

            // On success the result holds the file ID, the byte offset to resume from and the
            // configured maximum chunk size.
            if (_errorCode == 0)
            {
                result.ResumableFileUpload = new ResumableFileUploadDto
                {
                    FileId = _fileId,
                    Bytes = _actualFileSize,
                    MaxChunkSize = _resumableUploadConfigurationProvider.MaxUploadChunkSize
                };
                return result;
            }

            result.SetError(GetErrorType(_errorCode), _errorDescription, _errorCode);
            return result;
        }

        private static ErrorType GetErrorType(int errorCode)
        {
            // For example, 2850 from the comment check yields Validation, 2102 from the name check
            // yields WrongParameter, and any unlisted code falls back to WrongResult.
            switch (errorCode)
            {
                case 2092: //Invalid session information passed to function. #
                    return ErrorType.Unauthorized;

                case 2850: // Draft comments exceeded maximum size. #
                case 2710: // Cannot start upload because your account in the organization has been disabled. #
                case 3800: // Large File Integration not licensed. Unable to upload file with more than %1 MB. #
                    return ErrorType.Validation;

                case 3977:
                    return ErrorType.NoEntities;

                case 2056:
                    return ErrorType.Session;

                case 2102:
                case 2982:
                case 6100: //	You don’t have permission to process work items.
                case 6150: //	Failed to process work item.
                case 6102: //	The work item you are attempting to retrieve does not exist.
                    return ErrorType.WrongParameter;

                default:
                    return ErrorType.WrongResult;
            }
        }
    }
}
