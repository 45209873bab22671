/*
 * Updates a folder's inherit-access setting and/or its name and description, then returns the
 * folder's current details. A request with nothing to update is rejected as a validation error.
 * The first engine step that fails stops the update and reports the global engine's error through
 * the code table.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Folders
{
    public class UpdateFolderHandler : IRequestHandler<UpdateFolderRequest, FolderDetailsResult>
    {
        private readonly IFolderEngine _folderEngine;
        private readonly IGlobalEngine _globalEngine;
        private readonly IRequestHandler<FolderRequest, FolderDetailsResult> _folderDetailsHandler;
        private readonly ISILGetMsg _i18N;
        /// <summary>
        /// Reset on every Handle call, so it only carries the result of the current request.
        /// </summary>
        private FolderDetailsResult _handlerResult;

        /// <summary>
        /// Turns the global engine's error code into a result error type when an engine step fails.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            {2056, ErrorType.NotFound},
            {2090, ErrorType.Concurrency},
            {2100, ErrorType.Generic},
            {2020, ErrorType.NotFound},
            {2040, ErrorType.Unknown}
        };

        public UpdateFolderHandler(
            IFolderEngine folderEngine,
            IGlobalEngine globalEngine,
            IRequestHandler<FolderRequest, FolderDetailsResult> folderDetailsHandler,
            ISILGetMsg i18N
        )
        {
            _folderEngine = folderEngine;
            _globalEngine = globalEngine;
            _i18N = i18N;
            _folderDetailsHandler = folderDetailsHandler;
        }

        public FolderDetailsResult Handle(UpdateFolderRequest request)
        {
            _handlerResult = new FolderDetailsResult();

            if (!request.HasFieldsToUpdate())
            {
                _handlerResult.SetError(ErrorType.Validation, _i18N.GetMsg(90003));
                return _handlerResult;
            }

            // The inherit-access change runs before the key change, so if it fails the name and
            // description are left untouched.
            if (request.ShouldChangeInheritAccess())
            {
                if (!_folderEngine.FolderChangeParentInheritRights(request.Id.ToString(), null, request.InheritAccess.Value, false))
                {
                    _handlerResult.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
                    return _handlerResult;
                }
            }

            if (request.ShouldChangeDefaultInformation())
            {
                if (!_folderEngine.FolderChangeKeys(request.Id, request.Name, request.Description, true))
                {
                    _handlerResult.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
                    return _handlerResult;
                }
            }

            // On success the update request itself is passed as the FolderRequest, and the details
            // handler's result is returned.
            return _folderDetailsHandler.Handle(request);
        }
    }
}
