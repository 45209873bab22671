/*
 * Grants or changes a user's or group's permissions on a folder and answers with the folder's
 * refreshed access list. Handle rejects missing permissions and first resolves an Email entity
 * into a user or group. It then calls the base class's user or group path. GetResult re-reads the
 * list through the injected list handler, or maps the global engine's error fields when the grant
 * failed. An unregistered email recipient gets a temporary user created on the spot, and that
 * user's temporary password is passed on to the user path.
 */
using System;
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.ClassLib.Constants;
using ValvoVex.DMZ.ClassLib.Dto;
using ApiConstants = ValvoVex.DMZ.Application.Contracts.ApiConstants;

namespace ValvoVex.DMZ.Application.Folders
{
    public class SetFolderAclsHandler : UpdateFolderAclsHandlerBase, IRequestHandler<SetFolderAclsRequest, GetFolderAclListResult>
    {
        private readonly IGlobalEngine _globalEngine;
        private readonly IRequestHandler<FolderAclListRequest, GetFolderAclListResult> _getFolderAclsHandler;
        private readonly ISILGetMsg _i18N;
        private readonly IMsgEngine _messageEngine;
        /// <summary>
        /// The base class keeps its own private copy of the user engine, so CreateTempUser is
        /// called through this field.
        /// </summary>
        private readonly IUserEngine _userEngine;

        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            { ApiConstants.ERR_FOLDER_NO_ID_PROVIDED, ErrorType.NotFound },
            { UserErrorCodes.ERR_USER_WITH_NAME_ALREADY_EXIST, ErrorType.Client },
            { ApiConstants.ERR_USER_WITH_SUCH_EMAIL_ALREADY_EXISTS, ErrorType.Client },
            { ApiConstants.ERR_FOLDER_SHARE_DENIED, ErrorType.Unauthorized },
            {4410, ErrorType.Client},
            {3116, ErrorType.Client}
        };

        public SetFolderAclsHandler(
            IFolderEngine folderEngine,
            IGlobalEngine globalEngine,
            IRequestHandler<FolderAclListRequest, GetFolderAclListResult> getFolderAclsHandler,
            ISILGetMsg i18N,
            IMsgEngine msgEngine,
            IUserEngine userEngine) : base(folderEngine, userEngine)
        {
            _globalEngine = globalEngine;
            _getFolderAclsHandler = getFolderAclsHandler;
            _i18N = i18N;
            _messageEngine = msgEngine;
            _userEngine = userEngine;
        }

        public GetFolderAclListResult Handle(SetFolderAclsRequest message)
        {
            var result = new GetFolderAclListResult();
            if (message.Permissions == null)
            {
                result.SetError(ErrorType.Client, _i18N.GetMsg(ApiConstants.ERR_SAL_BVR_144_INVALID_ID_PROVIDED));
                return result;
            }


            bool added;
             var folderId = message.FolderId;
             // Despite its name, this holds the entity id for every type; only the Email branch
             // replaces it with a resolved user or group name.
             string email = message.EntityId;
             // Receives the tuple's third item, the temporary password. It stays null unless an
             // Email recipient was resolved, and it is non-empty only for a newly created
             // temporary user.
             string folderAddFilterByTypeName = null;
             var entityType = message.EntityType;
             if (message.EntityType == FolderAclEntryTypeEnum.Email)
             {
                 var entityState = GetEntityStateByEmail(email, result);
                 // A null tuple means GetEntityStateByEmail has already written the error into
                 // result.
                 if(entityState == null) return result;

                 email = entityState.Item1;
                 entityType = entityState.Item2;
                 folderAddFilterByTypeName = entityState.Item3;
             }

            // A null type ends here, and the switch's default catches None; both report message
            // 90011.
            if (entityType != null)
            {
                switch (entityType)
                {
                    case FolderAclEntryTypeEnum.User:
                        // The last argument fills the tempPassword parameter, so a freshly created
                        // temporary user is flagged as such to the engine.
                        added = SetFolderUserPermissions(message.FolderId, message.Permissions, message.NeedOverwritePermissions, message.NotificationMessage, email, folderAddFilterByTypeName);
                        break;
                    case FolderAclEntryTypeEnum.Group:
                        added = SetFolderUserGroupPermissions(message.FolderId, message.Permissions, message.NeedOverwritePermissions, message.NotificationMessage, email);
                        break;
                    default:
                        result.SetError(ErrorType.Client, _i18N.GetMsg(90011));
                        return result;
                }
            }
            else
            {
                result.SetError(ErrorType.Client, _i18N.GetMsg(90011));
                return result;
            }



            return GetResult(added, folderId);
        }

        /// <summary>
        /// Validates the address, asks the message engine for matching recipients and turns the
        /// first one into an id, an entity type and a temporary password. On any failure it writes
        /// an error into result and returns null.
        /// </summary>
        private Tuple<string, FolderAclEntryTypeEnum, string> GetEntityStateByEmail(string email, GetFolderAclListResult result)
        {
            if (!SILUtility.isValidEmail(email, true))
            {
                result.SetError(ErrorType.Client, _i18N.GetMsg(30206, email), ApiConstants.ERR_INVALID_EMAIL);
                return null;
            }

             IList<UsersGroupsToAddFolderPermissions> recipientInfo = null;

             // The engine may change email through the ref parameter; a false return or an empty
             // recipient list is reported from the global engine's error fields.
             if (!_messageEngine.CheckRecipientsOnFolderShareView(ref recipientInfo, ref email, "") ||
                 (recipientInfo.Count == 0))
             {
                 result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
                 return null;
             }

            // Only the first recipient is used; any others are ignored.
            var firstRecipient = recipientInfo[0];
            var entityId = firstRecipient.Id;
            string tempPassword = "";
            FolderAclEntryTypeEnum entityType;

            // "unreg", in any case, leads to a temporary user created from the recipient's id, and
            // both its name and its password must come back non-empty.
            if (firstRecipient.Type.Equals("unreg", StringComparison.OrdinalIgnoreCase))
             {
                    var userName = _userEngine.CreateTempUser(entityId, ref tempPassword);
                    if(string.IsNullOrEmpty(tempPassword) || string.IsNullOrEmpty(userName))
                    {
                        result.SetError(Contracts.Result.Errors.ErrorType.Client, _i18N.GetMsg(90011));
                        return null;
                    }
                    else
                    {
                        entityId = userName;
                        entityType = FolderAclEntryTypeEnum.User;
                    }
              }
              else
              {
                  // Any type other than "user", compared without case, is treated as a group.
                  entityType = firstRecipient.Type.Equals("user", StringComparison.OrdinalIgnoreCase)
                      ? FolderAclEntryTypeEnum.User
                      : FolderAclEntryTypeEnum.Group;
              }

            return new Tuple<string, FolderAclEntryTypeEnum, string>(entityId, entityType, tempPassword);
        }

        /// <summary>
        /// On success, re-runs the list handler for page 1 with 25 entries sorted by name
        /// ascending, so the response shows the folder's first page rather than only the changed
        /// entry. That handler parses folderId again and reports a non-numeric id itself.
        /// </summary>
        private GetFolderAclListResult GetResult(bool permissionsAdded, string folderId)
        {
            var result = new GetFolderAclListResult();
            if (permissionsAdded)
            {
                FolderAclListRequest folderAclListRequest =
                    new FolderAclListRequest(folderId, 1, 25, "name",
                        "asc");
                result = _getFolderAclsHandler.Handle(folderAclListRequest);
            }
            else
            {
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
            }

            return result;
        }
    }
}
