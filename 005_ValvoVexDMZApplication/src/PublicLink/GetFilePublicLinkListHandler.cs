/*
 * Returns a page of public links for one file. Unlike the package handlers, it runs no permission
 * check of its own. It clamps and validates paging, then asks the public link engine for the
 * links, which fills the paging info by ref. On success it copies the list and the actual paging
 * and sort fields into the result, and a null list becomes an error built from the global engine's
 * code.
 */
using System.Collections.Generic;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.PublicLink;
using ValvoVex.DMZ.Application.Contracts.Request;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.PublicLink
{
    public class GetFilePublicLinkListHandler :
        IRequestHandler<GetFilePublicLinkListRequest, GetFilePublicLinkListResult>
    {
        private readonly IPublicLinkEngine _filePublicLinkEngine;
        private readonly IGlobalEngine _globalEngine;

        /// <summary>
        /// Codes 2050 and 3450 map to NotFound, and 2020 and 2058 map to Forbidden.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            { 2050, ErrorType.NotFound },
            { 2020, ErrorType.Forbidden },
            { 3450, ErrorType.NotFound },
            { 2058, ErrorType.Forbidden },
        };

        public GetFilePublicLinkListHandler(IPublicLinkEngine filePublicLinkEngine, IGlobalEngine globalEngine)
        {
            _filePublicLinkEngine = filePublicLinkEngine;
            _globalEngine = globalEngine;
        }

        public GetFilePublicLinkListResult Handle(GetFilePublicLinkListRequest request)
        {
            var result = new GetFilePublicLinkListResult();

            request.ClampPageSize();
            if (!request.IsPagingValid(result))
            {
                return result;
            }

            var outPage = new OutCollectionInfo();

            // The sort field is passed on as given, since this handler has no sort-field list. The
            // two empty strings are fixed arguments.
            var publicLinkInfoList = _filePublicLinkEngine.GetFilePublicLinks(
                ref outPage,
                request.Id,
                string.Empty,
                string.Empty,
                request.Page,
                request.PerPage,
                request.SortField,
                request.IsSortAscending());

            // Null, not an empty list, signals failure. An empty list still goes through the page
            // size check and the paging copy.
            if (publicLinkInfoList != null)
            {
                if (!request.IsPageSizeValid(
                    outPage,
                    result))
                {
                    return result;
                }
                result.FilePublicLinks = publicLinkInfoList.ToList();
                result.SetActualPaging(outPage);
                result.SetActualSortedFields(outPage);
            }
            else
            {
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
            }

            return result;
        }
    }
}
