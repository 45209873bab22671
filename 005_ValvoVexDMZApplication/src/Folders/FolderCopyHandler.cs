/*
 * Copies a folder into a destination folder through the folder engine and returns the copy's
 * details. Success needs both a positive new id and the global engine reporting Success, and then
 * the injected details handler loads the copy. Otherwise the engine's error code and description
 * are turned into the result's error through _errorCodesToErrorTypes.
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
    public class FolderCopyHandler : IRequestHandler<FolderCopyRequest, FolderDetailsResult>
    {
        public FolderCopyHandler(IFolderEngine folderEngine,
        IGlobalEngine globalEngine,
        IRequestHandler<FolderRequest, FolderDetailsResult> getFolderDetailsHandler,
            ISILGetMsg i18N)
        {
            _folderEngine = folderEngine;
            _globalEngine = globalEngine;
            _getFolderDetailsHandler = getFolderDetailsHandler;
            _i18N = i18N;
        }

        /// <summary>
        /// Only MissingContent, StorageFull and NoFolderAccess have explicit error types in this
        /// table.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodesToErrorTypes = new Dictionary<int, ErrorType>
        {
            { (int)ValvoVexErrorCode.MissingContent, ErrorType.NotFound},
            { (int)ValvoVexErrorCode.StorageFull, ErrorType.BadGateway},
            { (int)ValvoVexErrorCode.NoFolderAccess, ErrorType.Unauthorized},
        };

        public FolderDetailsResult Handle(FolderCopyRequest request)
        {
            var result = new FolderDetailsResult();

            // Both ids go to the engine as strings. The global engine's error state is read right
            // after this call, since it reports whether the copy succeeded.
            int newId = _folderEngine.FolderCopy(request.Id.ToString(), request.DestinationFolderId.ToString());
            
            if(newId > 0 && _globalEngine.ErrorCode == (int)ValvoVexErrorCode.Success)
            {
                result = _getFolderDetailsHandler.Handle(new FolderRequest{ Id = newId});
            }
            else
            {
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodesToErrorTypes);
            }

            return result;
        }

        private readonly IFolderEngine _folderEngine;
        private readonly IGlobalEngine _globalEngine;
        private readonly IRequestHandler<FolderRequest, FolderDetailsResult> _getFolderDetailsHandler;
        private readonly ISILGetMsg _i18N;
    }
}
