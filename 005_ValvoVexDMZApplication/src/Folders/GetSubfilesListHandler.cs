/*
 * Lists one page of the files inside a folder. Handle clamps and checks the requested paging, then
 * asks the folder engine for that page while it fills an OutCollectionInfo with totals and sort
 * details. Those details and the mapped file DTOs are then copied into the result. When the engine
 * returns null, the error code and description left on the global engine become the result's
 * error, looked up through the handler's code map.
 */
namespace ValvoVex.DMZ.Application.Folders
{
    using System.Collections.Generic;
    using System.Linq;
    using AutoMapper;
    using ValvoVex.DMZ.Application.Contracts.Engine;
    using ValvoVex.DMZ.Application.Contracts.Files;
    using ValvoVex.DMZ.Application.Contracts.Folders;
    using ValvoVex.DMZ.Application.Contracts.Folders.Content;
    using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
    using ValvoVex.DMZ.Application.Contracts.Request;
    using ValvoVex.DMZ.Application.Contracts.Result;
    using ValvoVex.DMZ.Application.Contracts.Result.Errors;
    using ValvoVex.DMZ.ClassLib;

    public class GetSubfilesListHandler : IRequestHandler<GetSubfilesListRequest, GetSubfilesListResult>
    {
        /// <summary>
        /// Lookup passed to SetError together with the engine's error code; both listed codes map
        /// to ErrorType.Session.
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

        public GetSubfilesListHandler(IFolderEngine folderEngine, IGlobalEngine globalEngine, ISILGetMsg silGetMsg)
        {
            this._folderEngine = folderEngine;
            this._globalEngine = globalEngine;
            this._silGetMsg = silGetMsg;
        }

        public GetSubfilesListResult Handle(GetSubfilesListRequest request)
        {
            var result = new GetSubfilesListResult();

            // Clamping runs before IsPagingValid so the check sees the adjusted page size; an
            // invalid request returns early with whatever IsPagingValid wrote to the result, and
            // the engine is never called.
            request.ClampPageSize();
            if (!request.IsPagingValid(result))
            {
                return result;
            }

            var outCollectionInfo = new OutCollectionInfo();
            // The engine fills outCollectionInfo through ref. A null return, not an empty list,
            // signals failure, and the details then sit in _globalEngine's ErrorCode and
            // ErrorDescription.
            var folderFiles = _folderEngine.FolderListFilesIn(request.Id, string.Empty, ref outCollectionInfo, request.Page, request.PerPage, request.SortField, request.IsSortAscending(), request.NewOnly, request.Name);
            if (folderFiles != null)
            {
                // Paging is copied before IsPageSizeValid, so even a page rejected by that check
                // reports the totals the engine returned.
                result.SetActualPaging(outCollectionInfo);

                if (!request.IsPageSizeValid(outCollectionInfo, result))
                {
                    return result;
                }

                result.Files = Mapper.Map<List<SILFile>, List<FileDto>>(folderFiles.ToList());
                result.SetActualSortedFields(outCollectionInfo);
            }
            else
            {
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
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
