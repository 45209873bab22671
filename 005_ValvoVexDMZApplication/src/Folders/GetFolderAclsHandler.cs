/*
 * Returns one access entry of a folder, looked up by a numeric folder id and a prefixed entry id
 * such as "group!7". Handle parses both ids, asks the folder engine for the entry's details and,
 * on success, rewrites the entry's EntryId back into prefixed form, so the response carries the
 * same kind of id the client sent. Failures from parsing the folder id or from the engine are
 * routed through the global engine's error fields and the code map.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;
using ApiConstants = ValvoVex.DMZ.Application.Contracts.ApiConstants;

namespace ValvoVex.DMZ.Application.Folders
{
    public class GetFolderAclsHandler : IRequestHandler<FolderAclRequest, GetFolderAclResult>
    {
        private readonly IFolderEngine _folderEngine;
        private readonly IGlobalEngine _globalEngine;
        private readonly ISILGetMsg _silGetMsg;
        private readonly IFolderAclsIdManager _folderAclsIdManager;

        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            { 2056, ErrorType.NotFound },
            { ApiConstants.ERR_FOLDER_NO_ID_PROVIDED, ErrorType.NotFound }
        };

        public GetFolderAclsHandler(
            IFolderEngine folderEngine,
            IGlobalEngine globalEngine,
            ISILGetMsg silGetMsg,
            IFolderAclsIdManager folderAclsIdManager
            )
        {
            _folderEngine = folderEngine;
            _globalEngine = globalEngine;
            _silGetMsg = silGetMsg;
            _folderAclsIdManager = folderAclsIdManager;
        }

        public GetFolderAclResult Handle(FolderAclRequest message)
        {
            var result = new GetFolderAclResult();

            if (!int.TryParse(message.Id, out int folderId))
            {
                // Records code 2056 and localized message 60000, filled with the raw id, in the
                // global engine; the next line reads them back.
                SetParameterError(2056, 60000, message.Id);
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
                return result;
            }

            var folderAclEntry = _folderAclsIdManager.ParseId(message.EntryId);
            // ParseId yields an empty Id for input such as "user!", and None for any string
            // without a known prefix; both stop here before the engine is called.
            if(string.IsNullOrEmpty(folderAclEntry.Id) || folderAclEntry.Type == FolderAclEntryTypeEnum.None)
            {
                result.SetError(ErrorType.Client, _silGetMsg.GetMsg(ApiConstants.ERR_SAL_BVR_144_INVALID_ID_PROVIDED));
                return result;
            }

            var folderAcl = _folderEngine.FolderUserGetEntryDetails(folderId, folderAclEntry.Id, folderAclEntry.Type);
            if (folderAcl != null)
            {
                result.FolderAcl = folderAcl;
                result.FolderAcl.EntryId = _folderAclsIdManager.GetNewId(result.FolderAcl);
                return result;
            }

            // A null entry means the engine call failed, so the engine's last error code and
            // description are reported as the reason.
            result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
            return result;
        }

        private void SetParameterError(int errorCode, int errorDescription, string parameter)
        {
            _globalEngine.ErrorCode = errorCode;
            _globalEngine.ErrorDescription = _silGetMsg.GetMsg(errorDescription, parameter);
        }
    }
}
