/*
 * Moves a folder under a destination folder through the folder engine. On success it returns the
 * moved folder's current details, fetched by the injected folder-details handler. On failure it
 * builds an error result from the global engine's error code and description. The global engine is
 * read only after the move call fails.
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
    public class FolderMoveHandler : IRequestHandler<FolderMoveRequest, FolderDetailsResult>
    {
        private readonly IFolderEngine _folderEngine;
        private readonly IGlobalEngine _globalEngine;

        private readonly IRequestHandler<FolderRequest, FolderDetailsResult>
            _getFolderDetailsHandler;

        private readonly ISILGetMsg _i18N;

        /// <summary>
        /// Engine error codes that SetError can turn into a specific error type.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodesToErrorTypes = new Dictionary<int, ErrorType>
        {
            { 2020, ErrorType.NotFound },
            { 2090, ErrorType.UnexpectedError },
            { 2056, ErrorType.Unauthorized },
        };

        public FolderMoveHandler(
            IFolderEngine folderEngine,
            IGlobalEngine globalEngine,
            IRequestHandler<FolderRequest, FolderDetailsResult>
                getFolderDetailsHandler,
            ISILGetMsg i18N)
        {
            _folderEngine = folderEngine;
            _globalEngine = globalEngine;
            _getFolderDetailsHandler = getFolderDetailsHandler;
            _i18N = i18N;
        }

        public FolderDetailsResult Handle(FolderMoveRequest request)
        {
            var result = new FolderDetailsResult();

            // The engine takes both ids as strings.
            if (_folderEngine.FolderMove(request.Id.ToString(), request.DestinationFolderId.ToString()))
            {
                // The empty result is replaced by a fresh lookup of the same Id, so the caller
                // sees the folder's state after the move.
                result = _getFolderDetailsHandler.Handle(new FolderRequest { Id = request.Id });
            }
            else
            {
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodesToErrorTypes);
            }

            return result;
        }
    }
}
