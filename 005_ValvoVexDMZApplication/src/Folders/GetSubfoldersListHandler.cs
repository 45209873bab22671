/*
 * Returns one page of a folder's subfolders as FolderDto objects. Paging from the request is
 * clamped and validated, and SubFolderListSummary then fetches the page and fills an
 * OutCollectionInfo. That object supplies the actual paging, a second size check and the applied
 * sort fields. A null list from the engine turns the global engine's last error into the result's
 * error, using the local code map.
 */
namespace ValvoVex.DMZ.Application.Folders
{
    using System.Collections.Generic;
    using AutoMapper;
    using ValvoVex.DMZ.Application.Contracts.Engine;
    using ValvoVex.DMZ.Application.Contracts.Folders;
    using ValvoVex.DMZ.Application.Contracts.Folders.Content;
    using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
    using ValvoVex.DMZ.Application.Contracts.Request;
    using ValvoVex.DMZ.Application.Contracts.Result;
    using ValvoVex.DMZ.Application.Contracts.Result.Errors;
    using ValvoVex.DMZ.ClassLib;

    public class GetSubfoldersListHandler : IRequestHandler<GetSubfoldersListRequest, GetSubfoldersListResult>
    {
        /// <summary>
        /// Engine codes passed to SetError; 2056 and 2020 both map to ErrorType.Session.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            //SQL server delete folder trigger error.
            { 2056, ErrorType.Session },

            // Folder/File API parameter error.
            // #Access denied! You don’t have enough rights to the system to perform this action.
            { 2020, ErrorType.Session },
        };

        private readonly IFolderEngine _folderEngine;
        private readonly IGlobalEngine _globalEngine;

        private readonly ISILGetMsg _silGetMsg;

        public GetSubfoldersListHandler(IFolderEngine folderEngine, IGlobalEngine globalEngine, ISILGetMsg silGetMsg)
        {
            this._folderEngine = folderEngine;
            this._globalEngine = globalEngine;
            this._silGetMsg = silGetMsg;
        }

        public GetSubfoldersListResult Handle(GetSubfoldersListRequest request)
        {
            var result = new GetSubfoldersListResult();

            // Clamp first so IsPagingValid judges the adjusted size; a failed check returns at
            // once without calling the engine.
            request.ClampPageSize();
            if (!request.IsPagingValid(result))
            {
                return result;
            }
            var outCollectionInfo = new OutCollectionInfo();
            // outCollectionInfo is read only after this call, and a null return is the failure
            // signal that sends control to the error branch.
            var subFolders = this._folderEngine.SubFolderListSummary(request.Id, request.Page, request.PerPage, outCollectionInfo, request.SortField, request.IsSortAscending(), request.Name);

            if (subFolders != null)
            {
                // Actual paging is set before the size check, so a result rejected by
                // IsPageSizeValid still carries the engine's totals.
                result.SetActualPaging(outCollectionInfo);

                if (!request.IsPageSizeValid(outCollectionInfo, result))
                {
                    return result;
                }

                // Folders and sort fields are filled only after both paging checks pass.
                result.Folders = Mapper.Map<List<SILFolder>, List<FolderDto>>(subFolders);
                result.SetActualSortedFields(outCollectionInfo);
            }
            else
            {
                result.SetError(this._globalEngine.ErrorCode, this._globalEngine.ErrorDescription, _errorCodeMap);
            }

            return result;
        }

        private void SetParameterError(int errorCode, int errorDescription, string parameter)
        {
            this._globalEngine.ErrorCode = errorCode;
            this._globalEngine.ErrorDescription = this._silGetMsg.GetMsg(errorDescription, parameter);
        }
    }
}
