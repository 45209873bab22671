/*
 * Changes the permissions of one existing access entry, named by a prefixed id such as "user!bob",
 * and answers with that entry as it now stands. Handle parses the prefixed id and rejects an empty
 * id, a None type or missing permissions. It then calls the base class's user or group path with
 * overwrite on and no notification text. GetResult re-reads the entry through the injected
 * single-entry handler, or maps the global engine's error fields when the update failed.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.ClassLib.Constants;
using ApiConstants = ValvoVex.DMZ.Application.Contracts.ApiConstants;

namespace ValvoVex.DMZ.Application.Folders
{
    public class UpdateFolderAclHandler : UpdateFolderAclsHandlerBase, IRequestHandler<UpdateFolderAclRequest, GetFolderAclResult>
    {
        private readonly IGlobalEngine _globalEngine;
        /// <summary>
        /// Typed as the single-entry handler, so GetResult returns one entry rather than a list.
        /// </summary>
        private readonly IRequestHandler<FolderAclRequest, GetFolderAclResult> _getFolderAclsHandler;
        private readonly ISILGetMsg _i18N;
        private readonly IFolderAclsIdManager _folderAclsIdManager;

        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            { ApiConstants.ERR_FOLDER_NO_ID_PROVIDED, ErrorType.NotFound },
            { UserErrorCodes.ERR_USER_WITH_NAME_ALREADY_EXIST, ErrorType.Client },
            { ApiConstants.ERR_USER_WITH_SUCH_EMAIL_ALREADY_EXISTS, ErrorType.Client },
            {3116, ErrorType.Client},
            { ApiConstants.ERR_FOLDER_SHARE_DENIED, ErrorType.Unauthorized }
        };

        public UpdateFolderAclHandler(
            IFolderEngine folderEngine,
            IGlobalEngine globalEngine,
            IRequestHandler<FolderAclRequest, GetFolderAclResult> getFolderAclsHandler,
            ISILGetMsg i18N, 
            IFolderAclsIdManager folderAclsIdManager,
            IUserEngine userEngine) : base(folderEngine, userEngine)
        {
            _globalEngine = globalEngine;
            _getFolderAclsHandler = getFolderAclsHandler;
            _i18N = i18N;
            _folderAclsIdManager = folderAclsIdManager;
        }

        public GetFolderAclResult Handle(UpdateFolderAclRequest message)
        {
            var result = new GetFolderAclResult();
            var folderAclEntry = _folderAclsIdManager.ParseId(message.EntityId);
            if (string.IsNullOrEmpty(folderAclEntry.Id) || folderAclEntry.Type == FolderAclEntryTypeEnum.None ||
                message.Permissions == null)
            {
                result.SetError(ErrorType.Client, _i18N.GetMsg(ApiConstants.ERR_SAL_BVR_144_INVALID_ID_PROVIDED));
                return result;
            }

            bool added;
            var folderId = message.FolderId;
            // This is the part after the prefix, for example "7" for "group!7".
            var entityId = folderAclEntry.Id;
            switch (folderAclEntry.Type)
            {
                case FolderAclEntryTypeEnum.User:
                    // No temporary password is passed, so the engine's temporary-password flag is
                    // false for updates.
                    added = SetFolderUserPermissions(message.FolderId, message.Permissions, true, "", entityId);
                    break;
                case FolderAclEntryTypeEnum.Group:
                    added = SetFolderUserGroupPermissions(message.FolderId, message.Permissions, true, "", entityId);
                    break;
                default:
                    result.SetError(ErrorType.Client, _i18N.GetMsg(90011));
                    return result;
            }

            // The original prefixed id, not the stripped one, is passed on, because the
            // single-entry handler parses it again.
            return GetResult(added, folderId, message.EntityId);
        }

        /// <summary>
        /// This handler never parses folderId itself: the id first reaches the folder engine as a
        /// string and is checked as a number only by the single-entry handler called here.
        /// </summary>
        private GetFolderAclResult GetResult(bool permissionsAdded, string folderId, string userId)
        {
            var result = new GetFolderAclResult();
            if (permissionsAdded)
            {
                FolderAclRequest folderAclRequest = new FolderAclRequest { Id = folderId, EntryId = userId };
                result = _getFolderAclsHandler.Handle(folderAclRequest);
            }
            else
            {
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
            }

            return result;
        }
    }
}
