/*
 * Returns one page of a folder's access entries. Handle clamps and checks the request's paging,
 * parses the folder id, then calls the folder engine, which fills an OutCollectionInfo with the
 * paging and sort it actually used. On success each entry gets its prefixed id, and the result
 * copies the actual paging and sort fields. A null list means the engine failed, and its error
 * fields are mapped through the code map.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;
using ApiConstants = ValvoVex.DMZ.Application.Contracts.ApiConstants;

namespace ValvoVex.DMZ.Application.Folders
{
    public class GetFolderAclsListHandler : IRequestHandler<FolderAclListRequest, GetFolderAclListResult>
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

        public GetFolderAclsListHandler(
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

        public GetFolderAclListResult Handle(FolderAclListRequest message)
        {
            var result = new GetFolderAclListResult();
            var outCollectionInfo = new OutCollectionInfo();
            // Clamping changes the request itself before IsPagingValid runs, so validation sees
            // the clamped page size.
            message.ClampPageSize();
            if (!message.IsPagingValid(result))
                return result;

            if (!int.TryParse(message.Id, out int folderId))
            {
                SetParameterError(2056, 60000, message.Id);
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
                return result;
            }

            var folderAcls = _folderEngine.FolderListAccessControls(folderId, ref outCollectionInfo, message.Page,
                    message.PerPage, message.SortField, message.IsSortAscending());
            if (folderAcls != null)
            {
                // This check reads the collection info the engine filled in, so it can only run
                // after the call; when it fails, it has already set the result's error.
                if (!message.IsPageSizeValid(outCollectionInfo, result))
                    return result;
                // Each EntryId becomes a prefixed id such as "user!bob", so a client can pass it
                // straight to the single-entry and update handlers.
                folderAcls.ForEach(x => x.EntryId = _folderAclsIdManager.GetNewId(x));
                result.FolderAcls = folderAcls;
                result.SetActualPaging(outCollectionInfo);
                result.SetActualSortedFields(outCollectionInfo);
                return result;
            }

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
