/*
 * Changes the permissions of one existing folder access entry, addressed by its prefixed id, and
 * returns that entry as it reads after the change. Handle parses the id with the id manager and
 * rejects unknown ids or missing permissions. It then calls the base class setter for a user or a
 * group, always with overwrite on and an empty notification message. GetResult delegates to the
 * injected single-entry handler using the same prefixed id, or reports the global engine's last
 * error through _errorCodeMap.
 */
using ValvoVex.DMZ.Application.Contracts.Folders.Acls;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Folders.Acls
{
    public class UpdateFolderAclHandler : UpdateFolderAclsHandlerBase, IRequestHandler<UpdateFolderAclRequest, GetFolderAclResult>
    {
        private readonly IGlobalEngine _globalEngine;
        private readonly IRequestHandler<FolderAclRequest, GetFolderAclResult> _getFolderAclsHandler;
        private readonly ISILGetMsg _i18N;
        private readonly IFolderAclsIdManager _folderAclsIdManager;

        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            { 2020, ErrorType.NotFound },
            { 2984, ErrorType.Validation },
            { 2010, ErrorType.Validation },
            { 3116, ErrorType.Validation },
            { 2674, ErrorType.OverQuota }
        };

        /// <summary>
        /// userEngine is only handed to the base class; this handler keeps no reference of its own.
        /// </summary>
        public UpdateFolderAclHandler(IFolderEngine folderEngine, IGlobalEngine globalEngine, IRequestHandler<FolderAclRequest, GetFolderAclResult> getFolderAclsHandler, ISILGetMsg i18N, IFolderAclsIdManager folderAclsIdManager, IUserEngine userEngine) : base(folderEngine, userEngine)
        {
            _globalEngine = globalEngine;
            _getFolderAclsHandler = getFolderAclsHandler;
            _i18N = i18N;
            _folderAclsIdManager = folderAclsIdManager;
        }

        public GetFolderAclResult Handle(UpdateFolderAclRequest request)
        {
            var result = new GetFolderAclResult();
            var folderAclEntry = _folderAclsIdManager.ParseId(request.EntityId);

            // One message covers all three failures: an empty bare id, an unrecognized prefix, or
            // no permissions.
            if (string.IsNullOrEmpty(folderAclEntry.Id) || folderAclEntry.Type == FolderAclEntryTypeEnum.Undefined || request.Permissions == null)
            {
                result.SetError(ErrorType.Validation, _i18N.GetMsg(30205));
                return result;
            }
            
            bool permissionsAdded;
            var folderId = request.FolderId;
            var entityId = folderAclEntry.Id;
            switch (folderAclEntry.Type)
            {
                case FolderAclEntryTypeEnum.User:
                    // Because ParseId maps "home!" ids to User, home-folder entries take this path
                    // too. Unlike the set handler, no email argument is passed here.
                    permissionsAdded = SetFolderUserPermissions(request.FolderId, request.Permissions, true, "", entityId, request.OverrideBehaviourType);
                    break;
                case FolderAclEntryTypeEnum.Group:
                    permissionsAdded = SetFolderUserGroupPermissions(request.FolderId, request.Permissions, true, "", entityId);
                    break;
                default:
                    result.SetError(ErrorType.Validation, _i18N.GetMsg(90011));
                    return result;
            }

            // The original prefixed EntityId is passed on, not the bare id, because the
            // single-entry handler parses it again.
            return GetResult(permissionsAdded, folderId, request.EntityId);
        }

        private GetFolderAclResult GetResult(bool permissionsAdded, int folderId, string userId)
        {
            var result = new GetFolderAclResult();

            if (permissionsAdded)
            {
                var folderAclRequest = new FolderAclRequest
                {
                    Id = folderId,
                    EntryId = userId
                };
                result = _getFolderAclsHandler.Handle(folderAclRequest);
            }
            else
            {
                // A false result from the setter is the only failure signal, so its details come
                // from the global engine.
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
            }

            return result;
        }

    }
}
