/*
 * Returns one page of user groups, checking paging both before and after the engine call. Handle
 * clamps the requested page size and returns early if paging is invalid. It then asks
 * IUserGroupEngine for the page, and the engine fills an OutCollectionInfo that drives the
 * page-size check and supplies the actual paging and sort fields copied into the result. A null
 * list means failure, and the error then comes from IGlobalEngine.
 */
namespace ValvoVex.DMZ.Application.Groups
{
    using System.Collections.Generic;
    using global::ValvoVex.DMZ.Application.Contracts.Groups;
    using global::ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
    using global::ValvoVex.DMZ.Application.Contracts.Request;
    using global::ValvoVex.DMZ.Application.Contracts.Result;
    using global::ValvoVex.DMZ.ClassLib;
    using Errors = Contracts.Result.Errors;

#nullable enable
    public class GetGroupsListHandler : IRequestHandler<GetGroupsListRequest, GetGroupsListResult>
    {
        private readonly IUserGroupEngine _userGroupEngine;
        private readonly IGlobalEngine _globalEngine;

        private readonly Dictionary<int, Errors.ErrorType> _errorCodeMap = new()
        {
            { 2020, Errors.ErrorType.Fatal }
        };

        public GetGroupsListHandler(IUserGroupEngine userGroupEngine, IGlobalEngine globalEngine)
        {
            _userGroupEngine = userGroupEngine;
            _globalEngine = globalEngine;
        }

        public GetGroupsListResult Handle(GetGroupsListRequest request)
        {
            var result = new GetGroupsListResult();

            // Clamping comes before IsPagingValid so the check sees the adjusted size, and an
            // early return hands back whatever the validator put into result.
            request.ClampPageSize();
            if (!request.IsPagingValid(result))
                return result;
            var output = new OutCollectionInfo();

            var data = _userGroupEngine.UserGroupList(ref output,
                request.Page,
                request.PerPage,
                "",
                true,
                "",
                "",
                "");
            if (data != null)
            {
                if (!request.IsPageSizeValid(output, result))
                    return result;

                result.Groups = data;
                result.SetActualPaging(output);
                result.SetActualSortedFields(output);
            }
            else
            {
                // Engine code 2020 is classed as Fatal here.
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
            }

            return result;
        }
    }
}
