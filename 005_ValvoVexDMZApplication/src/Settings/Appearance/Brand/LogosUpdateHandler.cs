/*
 * Accepts a multipart upload that can replace an org's left, right and background logos, reset the
 * right or background logo to a placeholder, and switch custom notification branding.
 * GetUploadStream is called once per part and stores an in-memory buffer in an instance field.
 * GetResult then checks permission, validates every buffer, applies the changes to the engine and
 * the logo directory, and builds the response. Errors travel through the shared _errorCode and
 * _errorDescription fields, which LogLogoChange also writes to the audit log. Because of this, an
 * instance holds one request's state.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Abstractions;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Settings.Appearance.Brand;
using ValvoVex.DMZ.Application.Contracts.WebFarm;
using ValvoVex.DMZ.Application.Folders;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;

namespace ValvoVex.DMZ.Application.Settings.Appearance.Brand
{
    public class LogosUpdateHandler : IFileUploadRequestHandler<LogosUpdateRequest, LogosUpdateResult>
    {
        /// <summary>
        /// Byte limit for each logo buffer. ValidateFileContent rejects a buffer that reports
        /// LimitExceeded, and its log message states this value in bytes.
        /// </summary>
        private const int MAX_LOGO_FILE_SIZE = 100000;
        /// <summary>
        /// Limit for the buffers of the three flag fields. When read back, each flag must hold
        /// exactly "1" or "0".
        /// </summary>
        private const int MAX_DATA_SIZE = 16;
        /// <summary>
        /// Compared with the lower-cased extension from GetUploadStream, so "Logo.PNG" passes as
        /// "png". Both "jpg" and "jpeg" are listed because the extension is kept as uploaded.
        /// </summary>
        private static readonly string[] SupportedLogoFileExtensions = { "gif", "jpg", "jpeg", "png" };
        private const string LEFT_LOGO_TYPE = "leftlogo";
        private const string RIGHT_LOGO_TYPE = "rightlogo";
        /// <summary>
        /// This name and ALT_BACKGROUND_LOGO_TYPE feed the same background buffer, and both are
        /// validated under this name. If both parts arrive, the later one replaces the earlier
        /// buffer.
        /// </summary>
        private const string BACKGROUND_LOGO_TYPE = "headerbg";
        private const string ALT_BACKGROUND_LOGO_TYPE = "backgroundlogo";
        private const string APPLY_TO_NOTIFICATIONS_FIELD = "usecustomnotifbranding";
        private const string RESET_RIGHT_LOGO_FIELD = "resetrightlogo";
        private const string RESET_BACKGROUND_LOGO_FIELD = "resetbackgroundlogo";
        /// <summary>
        /// Placeholder image that ResetLogo copies over a logo. Its full path is built in the
        /// constructor.
        /// </summary>
        private const string NULL_LOGO_FILENAME = "null.gif";
        
        private readonly ILogger _logger;
        private readonly IFileSystem _fileSystem;
        private readonly IGlobalEngine _globalEngine;
        private readonly IOrgEngine _orgEngine;
        private readonly ICurrentUser _currentUser;
        private readonly ISILGetMsg _i18N;
        private readonly IHandlerAccessChecker _handlerAccessChecker;
        private readonly IQueryFormatter _queryFormatter;
        private readonly IQueryExecuter _queryExecuter;
        private readonly IChangeAuditService _changeAuditService;
        private readonly string _orgLogosPath;
        private readonly string _nullLogoPath;

        /// <summary>
        /// Single error slot for the request. Zero means no error so far, and GetResult skips
        /// processing once it is non-zero. LogLogoChange records whatever these two fields hold
        /// when it is called.
        /// </summary>
        private string _errorDescription = string.Empty;
        /// <summary>
        /// Each buffer stays null unless GetUploadStream saw its part. Later steps read null as
        /// "not submitted", not as an error.
        /// </summary>
        private LimitedMemoryStream _leftLogoStream;
        private string _leftLogoExtension;
        private LimitedMemoryStream _rightLogoStream;
        private string _rightLogoExtension;
        private LimitedMemoryStream _backgroundLogoStream;
        private string _backgroundLogoExtension;
        private LimitedMemoryStream _applyToNotificationsFieldStream;
        private LimitedMemoryStream _resetRightLogoFieldStream;
        private LimitedMemoryStream _resetBackgroundLogoFieldStream;
        private int _errorCode;
        /// <summary>
        /// Set as soon as anything is written to the engine or the logo directory. This lets
        /// ReloadOrgSettings run even when a later step fails.
        /// </summary>
        private bool _settingsChanged;

        public LogosUpdateHandler(
            ILogger logger,
            IFileSystem fileSystem,
            IConfigurationProvider configProvider,
            IGlobalEngine globalEngine,
            IOrgEngine orgEngine,
            ICurrentUser currentUser,
            ISILGetMsg i18N,
            IHandlerAccessChecker handlerAccessChecker,
            IQueryFormatter queryFormatter,
            IQueryExecuter queryExecuter,
            IChangeAuditService changeAuditService
        )
        {
            _logger = logger;
            _fileSystem = fileSystem;
            _globalEngine = globalEngine;
            _orgEngine = orgEngine;
            _currentUser = currentUser;
            _i18N = i18N;
            _handlerAccessChecker = handlerAccessChecker;
            _queryFormatter = queryFormatter;
            _queryExecuter = queryExecuter;
            _changeAuditService = changeAuditService;
            // With a WebBaseDir of "web", logos are stored in "web/images/InstLogos" and the
            // placeholder is "web/images/null.gif".
            string dirBase = configProvider.GetConfiguration<DmzFilesSettings>().WebBaseDir;
            string dirImages = Path.Combine(dirBase, "images");
            _orgLogosPath = Path.Combine(dirImages, "InstLogos");
            _nullLogoPath = Path.Combine(dirImages, NULL_LOGO_FILENAME);
        }

        /// <summary>
        /// Returns the stream the caller should fill with one part's data. Parts without a file
        /// name are treated as form fields, and parts with one as files; names are matched
        /// case-insensitively. Unknown names, and files with a rejected extension, get Stream.Null,
        /// so their data is discarded.
        /// </summary>
        public Stream GetUploadStream(LogosUpdateRequest request, string fieldName, string fileName)
        {
            Stream stream = Stream.Null;

            if (string.IsNullOrEmpty(fileName))
            {
                switch (fieldName.ToLower())
                {
                    case APPLY_TO_NOTIFICATIONS_FIELD:
                        _applyToNotificationsFieldStream= new LimitedMemoryStream(MAX_DATA_SIZE);
                        stream = _applyToNotificationsFieldStream;
                        break;
                    case RESET_RIGHT_LOGO_FIELD:
                        _resetRightLogoFieldStream = new LimitedMemoryStream(MAX_DATA_SIZE);
                        stream = _resetRightLogoFieldStream;
                        break;
                    case RESET_BACKGROUND_LOGO_FIELD:
                        _resetBackgroundLogoFieldStream = new LimitedMemoryStream(MAX_DATA_SIZE);
                        stream = _resetBackgroundLogoFieldStream;
                        break;
                    default:
                        _logger.Warning($"{nameof(LogosUpdateHandler)}.{nameof(GetUploadStream)}: Unexpected field {fieldName}");
                        break;
                }
            }
            else
            {
                // Takes the text after the last dot, without the dot and lower-cased:
                // "banner.JPEG" gives "jpeg". A name without a dot gives an empty string, which
                // ValidateFileExtension rejects.
                string extension = new FileInfo(fileName).Extension.TrimStart('.').ToLower();

                // The catch below drops the exception from ValidateFileExtension. Before throwing,
                // that method has already stored code 2430, audited the attempt and left the
                // stream as Stream.Null. GetResult then sees the non-zero code and skips all
                // processing.
                try
                {
                    switch (fieldName.ToLower())
                    {
                        case LEFT_LOGO_TYPE:
                            _logger.Debug($"{nameof(LogosUpdateHandler)}.{nameof(GetUploadStream)}: receiving new left logo file {fileName}");
                            ValidateFileExtension(extension, LEFT_LOGO_TYPE);
                            // A new buffer replaces any earlier one for the same field, so a
                            // repeated part keeps only the last upload.
                            _leftLogoStream = new LimitedMemoryStream(MAX_LOGO_FILE_SIZE);
                            _leftLogoExtension = extension;
                            stream = _leftLogoStream;
                            break;
                        case RIGHT_LOGO_TYPE:
                            _logger.Debug($"{nameof(LogosUpdateHandler)}.{nameof(GetUploadStream)}: receiving new right logo file {fileName}");
                            ValidateFileExtension(extension, RIGHT_LOGO_TYPE);
                            _rightLogoStream = new LimitedMemoryStream(MAX_LOGO_FILE_SIZE);
                            _rightLogoExtension = extension;
                            stream = _rightLogoStream;
                            break;
                        case BACKGROUND_LOGO_TYPE: // new header (new accounts)
                        case ALT_BACKGROUND_LOGO_TYPE: // old headers (legacy accounts, but still possible on new accounts)
                            _logger.Debug($"{nameof(LogosUpdateHandler)}.{nameof(GetUploadStream)}: receiving new background logo file {fileName}");
                            ValidateFileExtension(extension, BACKGROUND_LOGO_TYPE);
                            _backgroundLogoStream = new LimitedMemoryStream(MAX_LOGO_FILE_SIZE);
                            _backgroundLogoExtension = extension;
                            stream = _backgroundLogoStream;
                            break;
                        default:
                            _logger.Warning($"{nameof(LogosUpdateHandler)}.{nameof(GetUploadStream)}: Unexpected uploaded file {fieldName}={fileName}");
                            break;
                    }
                }
                catch (Exception)
                {
                    // swallow
                }
            }

            return stream;
        }

        /// <summary>
        /// Runs after every part has been buffered. A failed org permission check is audited with
        /// an empty logo type and returned at once. Otherwise, if no extension error was recorded,
        /// changes are applied in a fixed order: notification branding, left logo, right logo,
        /// background logo. The first failure stops the remaining steps but does not undo the
        /// earlier ones.
        /// </summary>
        public LogosUpdateResult GetResult()
        {
            LogosUpdateResult result = new LogosUpdateResult();

            if (!_handlerAccessChecker.CheckUserHasOrgPermission(result, "xsettings"))
            {
                // Copied into the fields so that LogLogoChange records the permission failure.
                _errorCode = result.Error.ErrorCode;
                _errorDescription = result.Error.Description;

                LogLogoChange(string.Empty);
                return result;
            }

            if (_errorCode == 0) // check error in GetUploadStream
            {
                // Every part is checked before any change is made. An empty or oversized logo, or
                // a flag other than "1" or "0", rejects the whole request with nothing written.
                try
                {
                    // validate all submitted content again
                    ValidateFileContent(_leftLogoStream, LEFT_LOGO_TYPE);
                    ValidateFileContent(_rightLogoStream, RIGHT_LOGO_TYPE);
                    ValidateFileContent(_backgroundLogoStream, BACKGROUND_LOGO_TYPE);
                    ValidateBooleanContent(_applyToNotificationsFieldStream, APPLY_TO_NOTIFICATIONS_FIELD);
                    ValidateBooleanContent(_resetRightLogoFieldStream, RESET_RIGHT_LOGO_FIELD);
                    ValidateBooleanContent(_resetBackgroundLogoFieldStream, RESET_BACKGROUND_LOGO_FIELD);

                    // Null when the field was absent, which leaves notification branding
                    // unchanged. Otherwise "1" switches it on and "0" switches it off.
                    bool? applyToNotifications = GetBooleanFromStream(_applyToNotificationsFieldStream);

                    if (applyToNotifications.HasValue)
                    {
                        // The engine signals failure by returning false and leaving the code and
                        // text on IGlobalEngine. They are rethrown here so the catch below records
                        // them.
                        if (!_orgEngine.InstChangeNotifBrandingSettings(_currentUser.InstID, applyToNotifications.Value, false, false))
                        {
                            throw new SILException(_globalEngine.ErrorCode, _globalEngine.ErrorDescription);
                        }

                        _settingsChanged = true;
                    }

                    ProcessLogoContents("logobig_{0}.{1}", LEFT_LOGO_TYPE, _leftLogoExtension, _leftLogoStream);

                    bool? resetRightLogo = GetBooleanFromStream(_resetRightLogoFieldStream);

                    // A reset wins over an upload: when the flag is "1", any uploaded right logo
                    // is ignored. The left logo has no reset flag.
                    if (resetRightLogo.HasValue && resetRightLogo.Value)
                    {
                        ResetLogo("logoright_{0}.{1}", RIGHT_LOGO_TYPE);
                    }
                    else
                    {
                        ProcessLogoContents("logoright_{0}.{1}", RIGHT_LOGO_TYPE, _rightLogoExtension, _rightLogoStream);
                    }

                    bool? resetBackgroundLogo = GetBooleanFromStream(_resetBackgroundLogoFieldStream);

                    if (resetBackgroundLogo.HasValue && resetBackgroundLogo.Value)
                    {
                        ResetLogo("headerbg_{0}.{1}", BACKGROUND_LOGO_TYPE);
                    }
                    else
                    {
                        ProcessLogoContents("headerbg_{0}.{1}", BACKGROUND_LOGO_TYPE, _backgroundLogoExtension, _backgroundLogoStream);
                    }
                }
                catch (SILException ex)
                {
                    // ValidateBooleanContent throws without setting the fields, so this is where
                    // its code is stored. Other SILExceptions arrive with the fields already set
                    // to these same values.
                    _errorCode = ex.ErrorCode;
                    _errorDescription = ex.ErrorDescription;
                }
                catch (Exception ex)
                {
                    // Any other failure becomes code 100, which GetErrorType maps to
                    // InternalServerError.
                    _logger.Exception($"{nameof(LogosUpdateHandler)}.{nameof(GetResult)}", ex);
                    _errorCode = 100;
                    _errorDescription = "Internal error";
                }

                // Placed after the catches, so a partly applied request still flags the org for
                // reload. For example, branding may change and then a logo write fail.
                if (_settingsChanged)
                {
                    ReloadOrgSettings();
                }
            }

            // On success, returns the org's logos as stored after the changes. On failure, the
            // stored code is mapped through GetErrorType.
            if (_errorCode == 0)
            {
                result.LogosDto = _orgEngine.InstGetLogos(_currentUser.InstID.ToString());
            }
            else
            {
                result.SetError(GetErrorType(_errorCode), _errorDescription, _errorCode);
            }

            return result;
        }

        /// <summary>
        /// Stores code 2430 and its message in the fields and audits the attempt before throwing.
        /// GetUploadStream swallows the exception and relies on the stored code.
        /// </summary>
        private void ValidateFileExtension(string extension, string logoType)
        {
            if (SupportedLogoFileExtensions.Contains(extension))
            {
                return;
            }
            _logger.Error($"{nameof(LogosUpdateHandler)}.{nameof(ValidateFileExtension)}: Unsupported logo file extension {extension} for type {logoType}");
            _errorCode = 2430;
            _errorDescription = _i18N.GetMsg(52002);
            
            LogLogoChange(logoType);
            throw new SILException(_errorCode, _errorDescription);
        }

        private void ValidateFileContent(LimitedMemoryStream fileContent, string logoType)
        {
            // Passes a part that was never submitted (null), or one that has data within the
            // limit. A zero-length upload, or one whose buffer reports LimitExceeded, is rejected
            // with code 2430.
            if (fileContent == null || fileContent.Length > 0 && !fileContent.LimitExceeded)
            {
                return;
            }
            _logger.Error($"{nameof(LogosUpdateHandler)}.{nameof(ValidateFileContent)}: {(fileContent.LimitExceeded ? $"File {logoType} exceeds maximum size of {MAX_LOGO_FILE_SIZE} bytes" : $"File {logoType} is empty")}");
            _errorCode = 2430;
            _errorDescription = _i18N.GetMsg(52002);
            
            LogLogoChange(logoType);
            throw new SILException(_errorCode, _errorDescription);
        }

        private void ValidateBooleanContent(Stream booleanContent, string parameterName)
        {
            if (booleanContent == null)
            {
                return;
            }
            // Rewinds so the whole written value is read, whatever position the writer left. The
            // comparison is exact, so values such as "true" or "1 " fail.
            booleanContent.Seek(0, SeekOrigin.Begin);
            string data = new StreamReader(booleanContent).ReadToEnd();

            if ("1".Equals(data) || "0".Equals(data))
            {
                return;
            }
            _logger.Error($"{nameof(LogosUpdateHandler)}.{nameof(ValidateBooleanContent)}: Invalid boolean value in stream for parameter {parameterName}: {data}");

            // Throws code 2430 without setting the fields; GetResult's catch stores it. No audit
            // entry is written for this case.
            throw new SILException(2430, _i18N.GetMsg(90525, parameterName));
        }

        /// <summary>
        /// Three outcomes: null for an absent field, true only for exactly "1", and false for
        /// anything else. GetResult validates first, so false here means "0".
        /// </summary>
        private static bool? GetBooleanFromStream(Stream stream)
        {
            if (stream == null)
            {
                return null;
            }

            stream.Seek(0, SeekOrigin.Begin);
            string data = new StreamReader(stream).ReadToEnd();

            return "1".Equals(data);
        }

        /// <summary>
        /// Replaces one logo file. Any existing file for this org and logo slot is deleted,
        /// whatever its extension, and the buffer is then written under the uploaded extension.
        /// With InstID 42 and "png", "logobig_{0}.{1}" becomes "logobig_42.png", and an older
        /// "logobig_42.jpg" is removed first.
        /// </summary>
        private void ProcessLogoContents(string filenameTemplate, string logoType, string extension, Stream content)
        {
            // A null stream means no upload for this slot. Returning before the try also skips the
            // audit entry in finally.
            if (content == null)
            {
                _logger.Debug($"{nameof(LogosUpdateHandler)}.{nameof(ProcessLogoContents)}: No logo provided for type {logoType}");
                return;
            }

            try
            {
                DeleteExistingLogoFiles(filenameTemplate);

                // Write new logo file
                string filename = Path.Combine(_orgLogosPath, string.Format(filenameTemplate, _currentUser.InstID, extension));
                _logger.Debug($"{nameof(LogosUpdateHandler)}.{nameof(ProcessLogoContents)}: Writing new logo file {filename}");

                using (Stream destination = _fileSystem.File.OpenWrite(filename))
                {
                    // Rewinds the buffer so the copy starts from its first byte.
                    content.Seek(0, SeekOrigin.Begin);
                    content.CopyTo(destination);
                }
                _settingsChanged = true;
                _changeAuditService.AuditWebFileStore(filename);
            }
            catch (SILException e)
            {
                _errorCode = e.ErrorCode;
                _errorDescription = e.ErrorDescription;
                throw;
            }
            catch (Exception ex)
            {
                // Unexpected errors, such as I/O failures, become code 2230 with the exception
                // message in the description.
                _logger.Exception($"{nameof(LogosUpdateHandler)}.{nameof(ProcessLogoContents)}", ex);
                _errorCode = 2230;
                _errorDescription = _i18N.GetMsg(52001, ex.Message);
                throw new SILException(_errorCode, _errorDescription);
            }
            finally
            {
                // Runs after the catch blocks have set the fields. The audit entry for this logo
                // type therefore carries the failure code and text, or zero on success.
                LogLogoChange(logoType);
            }
        }

        /// <summary>
        /// Replaces the slot's file with a copy of the placeholder, always under a gif extension.
        /// For example, with InstID 42 the right slot becomes "logoright_42.gif".
        /// </summary>
        private void ResetLogo(string filenameTemplate, string logoType)
        {
            try
            {
                DeleteExistingLogoFiles(filenameTemplate);

                // copy "none" logo to instance file location
                string filename = Path.Combine(_orgLogosPath, string.Format(filenameTemplate, _currentUser.InstID, "gif"));
                _logger.Debug($"{nameof(LogosUpdateHandler)}.{nameof(ResetLogo)}: Writing null to logo file {filename}");
                // File.Copy without overwrite fails if the target still exists, for instance when
                // its delete failed and was only logged. That failure is reported as code 2234.
                _fileSystem.File.Copy(_nullLogoPath, filename);
                _settingsChanged = true;
                _changeAuditService.AuditWebFileStore(filename);
            }
            catch (Exception ex)
            {
                _logger.Exception($"{nameof(LogosUpdateHandler)}.{nameof(ResetLogo)}", ex);
                _errorCode = 2234;
                _errorDescription = _i18N.GetMsg(52001, ex.Message);
                throw new SILException(_errorCode, _errorDescription);
            }
            finally
            {
                LogLogoChange(logoType);
            }
        }

        /// <summary>
        /// Turns the template into a wildcard for this org, such as "headerbg_42.*", and deletes
        /// each match in the logo directory. A failed delete is logged and skipped, so every match
        /// is still attempted.
        /// </summary>
        private void DeleteExistingLogoFiles(string filenameTemplate)
        {
            string filenamePattern = string.Format(filenameTemplate, _currentUser.InstID, "*");

            foreach (string existingLogo in _fileSystem.Directory.GetFiles(_orgLogosPath, filenamePattern))
            {
                _logger.Debug($"{nameof(LogosUpdateHandler)}.{nameof(DeleteExistingLogoFiles)}: Deleting existing logo file {existingLogo}");
                try
                {
                    _fileSystem.File.Delete(existingLogo);
                    _changeAuditService.AuditWebFileDelete(existingLogo);
                }
                catch (Exception ex)
                {
                    _logger.Exception($"{nameof(LogosUpdateHandler)}.{nameof(DeleteExistingLogoFiles)}", ex);
                }
            }
        }

        /// <summary>
        /// Covers the org's own row and any row whose ActAsInstID points at it. One parameter
        /// serves both comparisons.
        /// </summary>
        private void ReloadOrgSettings()
        {
            // Set Refresh bit to reload org settings in other web farm servers
            new SqlUpdateBuilder(_queryFormatter, _queryExecuter, SqlTable.xinst)
                .AddColumnValue("Refresh", 1)
                .AddAndToWhere($"(InstID={_queryFormatter.FormatParameterName("InstID")} OR ActAsInstID={_queryFormatter.FormatParameterName("InstID")})")
                .WithParameter("InstID", _currentUser.InstID)
                .Execute();
        }

        /// <summary>
        /// Writes one audit record with the current error code and description, so callers set the
        /// fields first. logoType names the affected slot, or is empty for a permission failure.
        /// </summary>
        private void LogLogoChange(string logoType)
        {
            _globalEngine.LogAuditLong(
                AuditLogActions.Org.NormalInst, // Audit action id
                _currentUser.InstID.ToString(), // InstID - Org ID / Partner Group ID
                _currentUser.ID, // Username
                string.Empty, // Return Filename
                string.Empty, // Download file path
                string.Empty, // Download Folder
                string.Empty, // Context
                string.Empty, // LogInst
                string.Empty, // LogPkgid
                _currentUser.IPAddress, // WebAddr
                _errorCode, 
                logoType,
                string.Empty, // Notification Email
                string.Empty, // Notification Was
                string.Empty, // Notification Is
                _errorDescription,
                string.Empty, // DestUsername
                string.Empty, // Tranid
                string.Empty, // ExtMailXferId
                0, // FileSize
                string.Empty, // RptDateRange
                string.Empty, // RptAction
                string.Empty, // RptResultsFilename
                string.Empty // RptResultsDownloadPath
            );
        }

        /// <summary>
        /// Only 2430, the validation code, becomes UnprocessableEntity. Codes 100, 2230, 2234 and
        /// any other code are treated as server errors.
        /// </summary>
        private static ErrorType GetErrorType(int errorCode)
        {
            switch (errorCode)
            {
                case 2430:
                    return ErrorType.UnprocessableEntity;
                case 2234:
                case 2230:
                case 100:
                default:
                    return ErrorType.InternalServerError;
            }
        }
    }
}
