/*
 * Moves a file into a destination folder given as a string id and returns the file's details
 * afterwards. A non-numeric folder id is turned into code 2056 before the engine is called. After
 * a successful move, the details are fetched for the same file id, because FileMove returns no new
 * id. On failure, the code and text come from _globalEngine and are given to SetError with
 * _errorCodesToErrorTypes.
 */
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Files
{
    public class FileMoveHandler : IRequestHandler<FileMoveRequest, FileDetailsResult>
    {
        private readonly IFileEngine                                     _fileEngine;
        private readonly IGlobalEngine                                   _globalEngine;
        private readonly IRequestHandler<FileRequest, FileDetailsResult> _getFileDetailsHandler;
        private readonly ISILGetMsg                                      _i18N;

        /// <summary>
        /// Maps engine codes to error types for SetError. A failed move never passes 2020 here,
        /// because IsInvalidFolder rewrites it to 2056.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodesToErrorTypes
            = new Dictionary<int, ErrorType>
            {
                { 2020, ErrorType.Validation },
                { 2092, ErrorType.NotFound },
                { 2058, ErrorType.Permission },
                { 2056, ErrorType.Validation }
            };

        public FileMoveHandler(IFileEngine                                     fileEngine,
                               IGlobalEngine                                   globalEngine,
                               IRequestHandler<FileRequest, FileDetailsResult> getFileDetailsHandler,
                               ISILGetMsg                                      i18N)
        {
            _fileEngine             = fileEngine;
            _globalEngine           = globalEngine;
            _getFileDetailsHandler = getFileDetailsHandler;
            _i18N = i18N;
        }

        public FileDetailsResult Handle(FileMoveRequest request)
        {
            FileDetailsResult fileDetails = new FileDetailsResult();
            bool success;
            if (int.TryParse(request.DestinationFolderId, out var folderId))
            {
                // FileMove reports only success or failure; the reason is left in _globalEngine.
                success = _fileEngine.FileMove( request.Id, folderId, "", "", "1");
            }
            else
            {
                // Puts code 2056 and message 60000, built from the raw id such as "abc", into
                // _globalEngine, so SetError reads them just as it would an engine failure.
                SetParameterError(2056, 60000, request.DestinationFolderId);
                fileDetails.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodesToErrorTypes);
                return fileDetails;
            }

            if (success)
            {
                fileDetails = _getFileDetailsHandler.Handle(new FileRequest { Id = request.Id });
            }
            else
            {
                var errorDescription = _globalEngine.ErrorDescription;
                var errorCode        = _globalEngine.ErrorCode;

                // Codes 2020 and 2056 both become code 2056, with message 60000 naming the
                // requested destination id.
                if (IsInvalidFolder(errorCode))
                {
                    errorDescription = _i18N.GetMsg(60000, request.DestinationFolderId);
                    errorCode        = 2056;
                }
                fileDetails.SetError(errorCode, errorDescription, _errorCodesToErrorTypes);
            }
            return fileDetails;
        }

        private static bool IsInvalidFolder(int errorCode)
        {
            return errorCode == 2020 || errorCode == 2056;

        }

        /// <summary>
        /// Writes the error into the shared global engine, overwriting any earlier code and
        /// description.
        /// </summary>
        private void SetParameterError(int errorCode, int errorDescription, string parameter)
        {
            _globalEngine.ErrorCode = errorCode;
            _globalEngine.ErrorDescription = _i18N.GetMsg(errorDescription, parameter);
        }
    }
}
