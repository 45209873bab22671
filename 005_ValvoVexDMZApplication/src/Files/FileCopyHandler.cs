/*
 * Copies a file into a destination folder given as a string id and returns the details of the new
 * copy. The folder id is parsed first, and a non-numeric id is reported as code 2056 without
 * calling the engine. A successful copy yields a positive new file id, whose details are fetched
 * through the injected details handler. A non-positive id means failure: the code and text are
 * read from globalEngine and given to SetError along with _errorCodesToErrorTypes.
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
    public class FileCopyHandler : IRequestHandler<FileCopyRequest, FileDetailsResult>
    {
        private readonly IFileEngine fileEngine;
        private readonly IGlobalEngine globalEngine;
        private readonly IRequestHandler<FileRequest, FileDetailsResult> _getFileDetailsHandler;
        private readonly ISILGetMsg                                      _i18N;

        /// <summary>
        /// Code-to-type table handed to SetError; codes 2020 and 2056 both map to Validation, and
        /// IsInvalidFolder rewrites either one to 2056 before the lookup.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodesToErrorTypes
            = new Dictionary<int, ErrorType>
            {
                { 2020, ErrorType.Validation },
                { 2092, ErrorType.NotFound },
                { 2058, ErrorType.Permission },
                { 2056, ErrorType.Validation }
            };

        public FileCopyHandler(IFileEngine fileEngine, 
            IGlobalEngine globalEngine, 
            IRequestHandler<FileRequest, FileDetailsResult> getFileDetailsHandler, 
            ISILGetMsg i18N)
        {
            this.fileEngine = fileEngine;
            this.globalEngine = globalEngine;
            _getFileDetailsHandler = getFileDetailsHandler;
            _i18N = i18N;
        }

        public FileDetailsResult Handle(FileCopyRequest request)
        {
            FileDetailsResult fileDetails = new FileDetailsResult();
            int resultFileID = 0;
            if(int.TryParse(request.DestinationFolderId, out int folderId))
            {
                // The new file's id is returned; 0 or less means the copy failed.
                resultFileID = fileEngine.FileCopy(request.Id, folderId, "", "1", true, false, "");
            }
            else
            {
                // Writes the error into globalEngine first, so the following SetError reads the
                // same kind of code and message an engine failure would leave there.
                SetParameterError(2056, 60000, request.DestinationFolderId);
                fileDetails.SetError(globalEngine.ErrorCode, globalEngine.ErrorDescription, _errorCodesToErrorTypes);
                return fileDetails;
            }

            if (resultFileID > 0)
            {
                fileDetails = _getFileDetailsHandler.Handle(new FileRequest {Id = resultFileID.ToString()});

                // A Permission error while reading the copy's details is passed on as Other,
                // keeping its description.
                if (fileDetails.Error != null && fileDetails.Error.ErrorType == ErrorType.Permission)
                {
                    fileDetails.SetError(ErrorType.Other, fileDetails.Error.Description);
                }
            }
            else
            {
                var errorDescription = globalEngine.ErrorDescription;
                var errorCode = globalEngine.ErrorCode;

                if (IsInvalidFolder(errorCode))
                {
                    // Engine codes 2020 and 2056 are replaced by code 2056 and message 60000 built
                    // from the raw destination id, e.g. "42".
                    errorDescription = _i18N.GetMsg(60000, request.DestinationFolderId);
                    errorCode        = 2056;
                }
                fileDetails.SetError(errorCode, errorDescription, _errorCodesToErrorTypes);
            }
            return fileDetails;
        }

        private bool IsInvalidFolder(int errorCode)
        {
            return errorCode == 2020 || errorCode == 2056;
        }


        private void SetParameterError(int errorCode, int errorDescription, string parameter)
        {
            globalEngine.ErrorCode = errorCode;
            globalEngine.ErrorDescription = _i18N.GetMsg(errorDescription, parameter);
        }
    }
}
