/*
 * Creates a folder beneath an existing folder and returns the new folder's details. Handle loads
 * the folder named by the request through the injected details handler, derives the new folder's
 * type from that folder's type, and calls the folder engine's add routine. On a positive new id it
 * reloads the new folder through the same details handler. Otherwise it builds the error from the
 * global engine's current error code and description.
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
    public class FolderAddHandler : IRequestHandler<FolderAddRequest, FolderDetailsResult>
    {
        public FolderAddHandler(IRequestHandler<FolderRequest, FolderDetailsResult> folderDetailsHandler,
                                IFolderEngine                                       folderEngine,
                                IGlobalEngine                                       globalEngine,
                                ISILGetMsg                                          i18N)
        {
            _folderDetailsHandler = folderDetailsHandler;
            this.folderEngine     = folderEngine;
            this.globalEngine     = globalEngine;
            _i18n                 = i18N;
        }

        public FolderDetailsResult Handle(FolderAddRequest request)
        {
            FolderDetailsResult result = new FolderDetailsResult();

            // The request itself goes to the details handler, so its Id names the parent folder.
            // Any failure there is returned unchanged, before anything is created.
            FolderDetailsResult tmpResult = _folderDetailsHandler.Handle(request);

            if (!tmpResult.IsSuccessful)
            {
                return tmpResult;
            }

            // Only the four parent types keyed in _parentTypeMap are accepted. Any other parent
            // type yields a validation error with the localized message 30520 and no engine call.
            FolderTypeEnum? newFolderType = GetFolderTypeFromParent(tmpResult.Folder);

            if (newFolderType == null)
            {
                result.SetError(ErrorType.Validation, _i18n.GetMsg(30520));
                return result;
            }

            int newId = InvokeEngineFolderAdd(request, newFolderType.GetValueOrDefault());

            // The engine signals success with a positive id. Zero or a negative value means the
            // add failed, and the reason is read from globalEngine's error state left by that
            // call.
            if (newId > 0)
            {
                result = _folderDetailsHandler.Handle(new FolderRequest(newId));
                if (!result.IsSuccessful)
                {
                    // Only the error type is rewritten; the code and description from the lookup
                    // are kept. This failure happens after the engine has already returned a new
                    // id.
                    result.Error.ErrorType = TranslateNewDetailsError(result.Error.ErrorType);
                }
            }
            else
            {
                result.SetError(globalEngine.ErrorCode, globalEngine.ErrorDescription, _errorCodeMap);
            }

            return result;
        }

        /// <summary>
        /// SetError looks up globalEngine.ErrorCode in this table when the add fails.
        /// </summary>
        private static readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            {
                2020, ErrorType.NotFound
            },
            {
                2050, ErrorType.Unauthorized
            },
            {
                2850, ErrorType.Unauthorized
            },
            {
                2068, ErrorType.Unauthorized
            },
            {
                2090, ErrorType.BadGateway
            },
            {
                2070, ErrorType.Validation
            },
            {
                2100, ErrorType.Validation
            },
            {
                2080, ErrorType.Validation
            },
            {
                2040, ErrorType.Other
            },
            {
                2210, ErrorType.Other
            },
            {
                100, ErrorType.Other
            },
            {
                0, ErrorType.Other
            },
        };

        /// <summary>
        /// TranslateNewDetailsError uses this table. Its only entry maps to Other, and unmapped
        /// types also fall back to Other, so every failure from reloading the new folder is
        /// reported as Other.
        /// </summary>
        private static readonly Dictionary<ErrorType, ErrorType> _folderDetailsErrorMap = new Dictionary<ErrorType, ErrorType>
        {
            {
                ErrorType.Unauthorized, ErrorType.Other
            },
        };

        /// <summary>
        /// Keys are parent folder types and values are the type given to the new child. For
        /// example, a MyFolderSubFolder parent yields a MyFolder child, and a MyFolderShared parent
        /// yields SharedFolder.
        /// </summary>
        private static readonly Dictionary<FolderTypeEnum, FolderTypeEnum> _parentTypeMap = new Dictionary<FolderTypeEnum, FolderTypeEnum>
        {
            {
                FolderTypeEnum.MyFolder, FolderTypeEnum.MyFolder
            },
            {
                FolderTypeEnum.MyFolderSubFolder, FolderTypeEnum.MyFolder
            },
            {
                FolderTypeEnum.MyFolderShared, FolderTypeEnum.SharedFolder
            },
            {
                FolderTypeEnum.WorkSpace, FolderTypeEnum.WorkSpace
            },
        };

        /// <summary>
        /// Returns null when the parent's type has no entry; Handle turns that into a validation
        /// error.
        /// </summary>
        private static FolderTypeEnum? GetFolderTypeFromParent(FolderDto parentFolder)
        {
            if (!_parentTypeMap.TryGetValue(parentFolder.FolderType, out FolderTypeEnum child))
            {
                return null;
            }

            return child;
        }

        private ErrorType TranslateNewDetailsError(ErrorType errorType)
        {
            if (!_folderDetailsErrorMap.TryGetValue(errorType, out ErrorType newErrorType))
            {
                newErrorType = ErrorType.Other;
            }

            return newErrorType;
        }

        /// <summary>
        /// Only the name, the new type, the request Id and the inherit-permissions value come from
        /// the request. The Id is sent as a string in the action argument. Id, parent id, path and
        /// mailbase go in as zero or empty, auto-delete is disabled, and the remaining flags are
        /// fixed. Values the engine writes back through ref are ignored; only its returned id is
        /// used.
        /// </summary>
        private int InvokeEngineFolderAdd(FolderAddRequest message, FolderTypeEnum newFolderType)
        {
            int ip_id = 0;

            int ip_type = (int)newFolderType;

            int    ip_parent_id       = 0;
            string ip_folder_path     = string.Empty;
            string mailbase           = string.Empty;
            bool   disable_autodelete = true;
            string action_to_perform  = message.Id.ToString();
            // Per VB implementation set this to yes regardless
            bool inherit_folder_user_perms = true;

            bool notifydeletebynolongerexist = false;

            bool folder_range_search_CaseInsensitive = false;

            int inherit_permissions = (int)message.InheritPermissions;

            return folderEngine.FolderAdd
                (
                 message.Name, ref ip_id, ref ip_type, ref ip_parent_id,
                 ref ip_folder_path, ref mailbase,
                 ref disable_autodelete, ref action_to_perform,
                 ref inherit_folder_user_perms,
                 ref notifydeletebynolongerexist, ref folder_range_search_CaseInsensitive,
                 ref inherit_permissions,
                 false
                );
        }
        private readonly IRequestHandler<FolderRequest, FolderDetailsResult> _folderDetailsHandler;
        private readonly IFolderEngine folderEngine;
        private readonly IGlobalEngine     globalEngine;
        private readonly ISILGetMsg        _i18n;
    }
}
