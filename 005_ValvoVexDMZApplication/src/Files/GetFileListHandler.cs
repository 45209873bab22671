/*
 * Lists files in pages, optionally only new ones, with no permission check of its own. The
 * request's page size is clamped and validated first. The engine then returns the page and fills
 * an OutCollectionInfo, and that info drives both a second page-size check and the actual paging
 * and sort fields copied onto the result. A null list means the engine failed, and its last error
 * is reported instead.
 */
using System.Collections.Generic;
using System.Linq;
using AutoMapper;
using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Files
{
    public class GetFileListHandler : IRequestHandler<GetFileListRequest, GetFileListResult>
    {
        private readonly IFileEngine fileEngine;
        private readonly IGlobalEngine globalEngine;

        /// <summary>
        /// Only 2020 has a mapped type here, reported as NotFound.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            {2020, ErrorType.NotFound},
        };

        public GetFileListHandler(IFileEngine fileEngine, IGlobalEngine globalEngine)
        {
            this.fileEngine = fileEngine;
            this.globalEngine = globalEngine;
        }

        public GetFileListResult Handle(GetFileListRequest request)
        {
            var result = new GetFileListResult();

            request.ClampPageSize();

            if (!request.IsPagingValid(result))
            {
                return result;
            }

            OutCollectionInfo info = new OutCollectionInfo();
            var list = fileEngine.FilesListAll(ref info, request.Page, request.PerPage, request.SortField,
                request.IsSortAscending(), request.NewOnly);
            if (list != null)
            {
                if (!request.IsPageSizeValid(info, result))
                {
                    return result;
                }
                // Each engine item is mapped to a FileDto separately, keeping the engine's order.
                result.Files = list.Select(Mapper.Map<FileDto>).ToList();
                result.SetActualPaging(info);
                result.SetActualSortedFields(info);
            }
            else
            {
                result.SetError(globalEngine.ErrorCode, globalEngine.ErrorDescription, _errorCodeMap);
            }

            return result;
        }
    }
}
