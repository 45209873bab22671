/*
 * Deletes one user or group entry from a folder's access list and returns a result that is either
 * empty or holds one error. Handle checks that an entity type is present, parses the folder id,
 * then calls the folder engine. Every failure after the first check goes through the shared global
 * engine: its ErrorCode and ErrorDescription are read back and translated through the handler's
 * code map.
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
    public class DeleteFolderAclsHandler : IRequestHandler<DeleteFolderAclsRequest, HasErrorResult>
    {
        private readonly IFolderEngine _folderEngine;
        private readonly IGlobalEngine _globalEngine;
        private readonly ISILGetMsg _i18N;

        /// <summary>
        /// Engine codes 2056 and 2020 become NotFound and 2678 becomes Client when the result's
        /// error type is chosen.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            { 2056, ErrorType.NotFound },
            { 2020, ErrorType.NotFound },
            { 2678, ErrorType.Client }
        };

        public DeleteFolderAclsHandler(
            IFolderEngine folderEngine,
            IGlobalEngine globalEngine,
            ISILGetMsg i18N)
        {
            _folderEngine = folderEngine;
            _globalEngine = globalEngine;
            _i18N = i18N;
        }

        public HasErrorResult Handle(DeleteFolderAclsRequest message)
        {
            var result = new HasErrorResult();
            if (!message.EntityType.HasValue)
            {
                result.SetError(ErrorType.Client, _i18N.GetMsg(30217));
                return result;
            }

            if (!int.TryParse(message.FolderId, out int folderId))
            {
                SetParameterError(2056, 60000, message.FolderId);
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
                return result;
            }

            // Only User maps to "user"; Group and every other value, such as Email or None, are
            // sent as "group".
            var entityType = message.EntityType == FolderAclEntryTypeEnum.User ? "user" : "group";
            if (!_folderEngine.FolderUserDelete(folderId, message.EntityId, entityType))
            {
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
            }

            return result;
        }

        /// <summary>
        /// Writes into the global engine rather than into the result, so the caller must call
        /// SetError with the engine's fields afterwards, as the parse branch does.
        /// </summary>
        private void SetParameterError(int errorCode, int errorDescription, string parameter)
        {
            _globalEngine.ErrorCode = errorCode;
            _globalEngine.ErrorDescription = _i18N.GetMsg(errorDescription, parameter);
        }
    }
}
