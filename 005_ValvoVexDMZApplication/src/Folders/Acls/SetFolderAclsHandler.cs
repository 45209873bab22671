/*
 * Grants or replaces a folder permission set for a user, a group or an e-mail address, then
 * answers with the first page of the folder's access list. For an e-mail entity, Handle first
 * resolves the address through the message engine into a user or group id, creating a temporary
 * user when the address belongs to an unregistered recipient. The resolved entity goes to the base
 * class's user or group permission setter. GetResult then either runs the injected list handler or
 * reports the global engine's last error.
 */
using ValvoVex.DMZ.Application.Contracts.Folders.Acls;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using System.Collections.Generic;
using ValvoVex.DMZ.ClassLib.Dto;
using System;
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Folders.Acls
{
    public class SetFolderAclsHandler : UpdateFolderAclsHandlerBase, IRequestHandler<SetFolderAclsRequest, GetFolderAclListResult>
    {
        private readonly IGlobalEngine _globalEngine;
        private readonly IRequestHandler<FolderAclListRequest, GetFolderAclListResult> _getFolderAclsHandler;
        private readonly ISILGetMsg _i18N;
        private readonly IMsgEngine _messageEngine;
        private readonly IUserEngine _userEngine;

        /// <summary>
        /// The same map translates engine codes for failures during e-mail resolution and for
        /// failures while setting permissions.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            { 2020, ErrorType.NotFound },
            { 2984, ErrorType.Validation },
            { 2010, ErrorType.Validation },
            { 2674, ErrorType.OverQuota },
            { 4410, ErrorType.Validation },
            { 3116, ErrorType.Validation }
        };

        public SetFolderAclsHandler(IFolderEngine folderEngine, IGlobalEngine globalEngine, IRequestHandler<FolderAclListRequest, GetFolderAclListResult> getFolderAclsHandler, ISILGetMsg i18N, IMsgEngine msgEngine, IUserEngine userEngine) : base(folderEngine, userEngine)
        {
            _globalEngine = globalEngine;
            _getFolderAclsHandler = getFolderAclsHandler;
            _i18N = i18N;
            _messageEngine = msgEngine;
            _userEngine = userEngine;
        }

        public GetFolderAclListResult Handle(SetFolderAclsRequest request)
        {
            var result = new GetFolderAclListResult();

            if (request.Permissions == null)
            {
                result.SetError(ErrorType.Validation, _i18N.GetMsg(30205));
                return result;
            }

            bool permissionsAdded;
            var folderId = request.FolderId;
            var entityId = request.EntityId;
            var entityType = request.EntityType;
            string email = null;
            // For e-mail entities the local entityId, entityType and email are replaced by the
            // resolved values. Other types pass through unchanged, with email left null.
            if (entityType == FolderAclEntryTypeEnum.Email)
                {
                var entityState = GetEntityStateByEmail(entityId, result);
                if(entityState == null)
                {
                    // GetEntityStateByEmail has already put the error on result, so it is returned
                    // directly.
                    return result;
                }

                entityId = entityState.Item1;
                entityType = entityState.Item2;
                // The third tuple item is the verification code, which is empty unless a temporary
                // user was created.
                email = entityState.Item3;
            }

            switch (entityType)
            {
                case FolderAclEntryTypeEnum.User:
                    // Only the user path receives the override behaviour and the email value.
                    permissionsAdded = SetFolderUserPermissions(request.FolderId, request.Permissions, request.NeedOverwritePermissions, request.NotificationMessage, entityId, request.OverrideBehaviourType, email);
                    break;
                case FolderAclEntryTypeEnum.Group:
                    permissionsAdded = SetFolderUserGroupPermissions(request.FolderId, request.Permissions, request.NeedOverwritePermissions, request.NotificationMessage, entityId);
                    break;
                default:
                    // Types still unresolved here, such as Undefined, end in a validation error.
                    result.SetError(ErrorType.Validation, _i18N.GetMsg(90011));
                    return result;
            }

            return GetResult(permissionsAdded, folderId);
        }

        private Tuple<string, FolderAclEntryTypeEnum, string> GetEntityStateByEmail(string email, GetFolderAclListResult result)
        {
            // The address is checked before any lookup; on failure the error also carries the
            // extra code 2076 passed to SetError.
            if (!SILUtility.isValidEmail(email, true))
            {
                result.SetError(ErrorType.Validation, _i18N.GetMsg(30206, email), 2076);
                return null;
            }

            IList<UsersGroupsToAddFolderPermissions> users = null;
            // The lookup may rewrite users and email through the ref arguments. An empty list
            // counts as a failure, and the || short-circuits, so Count is read only when the call
            // succeeded.
            if (!_messageEngine.CheckRecipientsOnFolderShareView(ref users, ref email, "") || users.Count == 0)
            {
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
                return null;
            }

            // Only the first match is used.
            var user = users[0];
            var userId = user.Id;

            var verificationCode = "";
            FolderAclEntryTypeEnum entityType = FolderAclEntryTypeEnum.Undefined;

            // An unregistered recipient gets a temporary user; both the new id and the
            // verification code must be non-empty to continue.
            if (user.Type.Equals("unreg", StringComparison.OrdinalIgnoreCase))
            {
                var tempusrId = _userEngine.CreateTempUser(userId, ref verificationCode);
                if (string.IsNullOrEmpty(verificationCode) || string.IsNullOrEmpty(tempusrId))
                {
                    result.SetError(ErrorType.Validation, _i18N.GetMsg(90011));
                    return null;
                }
                else
                {
                    userId = tempusrId;
                    entityType = FolderAclEntryTypeEnum.User;
                }

            }
            else
            {
                // Any type other than "user", compared case-insensitively, is treated as a group.
                entityType = user.Type.Equals("user", StringComparison.OrdinalIgnoreCase) ? FolderAclEntryTypeEnum.User : FolderAclEntryTypeEnum.Group;
            }

            return new Tuple<string, FolderAclEntryTypeEnum, string>(userId, entityType, verificationCode);
        }

        private GetFolderAclListResult GetResult(bool permissionsAdded, int folderId)
        {
            var result = new GetFolderAclListResult();

            if (permissionsAdded)
            {
                // A successful change returns page 1 with 25 entries, sorted by name ascending,
                // rather than just the changed entry.
                var folderUserList = new FolderAclListRequest(folderId, 1, 25, "name", "asc");
                result = _getFolderAclsHandler.Handle(folderUserList);
            }
            else
            {
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
            }

            return result;
        }
    }
}
