/*
 * Removes one user or group entry from a folder's access list and reports the outcome as a
 * HasErrorResult. Handle checks that an entity type was supplied, turns it into the lowercase
 * string the folder engine expects, and calls FolderUserDelete. On failure it reads the code and
 * description left on the global engine and translates the code through _errorCodeMap.
 */
using ValvoVex.DMZ.Application.Contracts.Folders.Acls;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Folders.Acls
{
    public class DeleteFolderAclsHandler : IRequestHandler<DeleteFolderAclsRequest, HasErrorResult>
    {
        private readonly IFolderEngine _folderEngine;
        private readonly IGlobalEngine _globalEngine;
        private readonly ISILGetMsg _i18N;

        /// <summary>
        /// Engine error codes listed here become the given ErrorType when SetError builds the
        /// failure result.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            { 2056, ErrorType.NotFound },
            { 2020, ErrorType.NotFound },
            { 2678, ErrorType.Validation }
        };

        public DeleteFolderAclsHandler(IFolderEngine folderEngine, IGlobalEngine globalEngine, ISILGetMsg i18N)
        {
            _folderEngine = folderEngine;
            _globalEngine = globalEngine;
            _i18N = i18N;
        }

        public HasErrorResult Handle(DeleteFolderAclsRequest request)
        {
            var result = new HasErrorResult();

            string entityType;
            // A missing type is rejected before the folder engine is touched.
            if (request.EntityType == null)
            {
                result.SetError(ErrorType.Validation, _i18N.GetMsg(30217));
                return result;
            }
            else
            {
                // Only User becomes "user"; every other enum value, including Email and Undefined,
                // is sent as "group".
                entityType = request.EntityType == FolderAclEntryTypeEnum.User ? "user" : "group";
            }

            if (!_folderEngine.FolderUserDelete(request.FolderId, request.EntityId, entityType))
            {
                // The engine reports failure only through its boolean result, so the error details
                // are read from the global engine right after the call.
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
            }

            return result;
        }
    }
}
