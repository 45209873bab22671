/*
 * Updates a file's name and its "new" marker for the current user, then returns fresh file
 * details. Handle rejects requests with nothing to update and looks the file up through the
 * details handler to confirm it exists and to get its folder id. It applies the rename and then
 * the marker change, each only when requested, and finally reads the details again so the response
 * reflects the changes. The steps are separate engine calls, so a failure after a rename leaves
 * the rename applied while the result reports the error.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Files
{
    public class UpdateFileHandler : IRequestHandler<UpdateFileRequest, FileDetailsResult>
    {
        private readonly IFileEngine fileEngine;
        private readonly IGlobalEngine globalEngine;
        private readonly IRequestHandler<FileRequest, FileDetailsResult> _getDetailsHandler;
        private readonly ISILGetMsg _i18N;

        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            {6102, ErrorType.BadRequest},
            {6150, ErrorType.DependencyConflict},
            {2092, ErrorType.DependencyConflict},
            {2040, ErrorType.BadRequest},
            {2102, ErrorType.Conflict},
            {2020, ErrorType.Forbidden},
            {5100, ErrorType.InternalServerError},
        };

        public UpdateFileHandler(IFileEngine fileEngine, IGlobalEngine globalEngine, IRequestHandler<FileRequest, FileDetailsResult> getDetailsHandler, ISILGetMsg i18N)
        {
            this.fileEngine = fileEngine;
            this.globalEngine = globalEngine;
            _getDetailsHandler = getDetailsHandler;
            _i18N = i18N;
        }

        public FileDetailsResult Handle(UpdateFileRequest request)
        {
            var result = new FileDetailsResult();

            if (!request.HasFieldsToUpdate())
            {
                result.SetError(5100, _i18N.GetMsg(90003), _errorCodeMap);
                return result;
            }

            // The update request is passed as a FileRequest; any error is copied unchanged, so
            // callers see the details handler's error type.
            var knownFile = _getDetailsHandler.Handle(request);
            if (!knownFile.IsSuccessful)
            {
                result.Error = knownFile.Error;
                return result;
            }

            // The && skips FileRename entirely when no rename is wanted; the rename needs the
            // folder id from the first lookup.
            if (request.ShouldRename() && !fileEngine.FileRename(request.Id, knownFile.File.FolderID, request.Name))
            {
                result.SetError(globalEngine.ErrorCode, globalEngine.ErrorDescription, _errorCodeMap);
                return result;
            }

            if (request.ShouldChangeIsNew())
            {
                // True creates the current user's new-file token, false deletes it.
                var isNewSuccessful = request.IsNew.Value
                    ? fileEngine.FileCreateNewFileTokenForCurrentUser(request.Id)
                    : fileEngine.FileDeleteNewFileTokenForCurrentUser(request.Id);
                if (!isNewSuccessful)
                {
                    result.SetError(globalEngine.ErrorCode, globalEngine.ErrorDescription, _errorCodeMap);
                    return result;
                }
            }

            // A second lookup after all changes, so the returned details show the new name and
            // marker rather than the state read before the update.
            var detailsResult = _getDetailsHandler.Handle(request);
            if (detailsResult.IsSuccessful)
            {
                result.File = detailsResult.File;
            }
            else
            {
                result.Error = detailsResult.Error;
            }

            return result;
        }
    }
}
