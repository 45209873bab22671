/*
 * Returns one page of the groups a user belongs to. The request's page size is clamped and its
 * paging checked before the engine is called. The engine then returns the groups and fills an
 * OutCollectionInfo, whose totals and sort fields are copied onto the result. A null group list
 * means failure, and the engine's error is mapped with code 2020 reported as NotFound.
 */
using ValvoVex.DMZ.Application.Contracts.Groups;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Users;
using ValvoVex.DMZ.ClassLib;
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Users
{
    public class GetUserGroupsHandler : IRequestHandler<UserGroupsRequest, GetGroupsListResult>
    {
        private readonly IUserEngine userEngine;
        private readonly IGlobalEngine globalEngine;
        /// <summary>
        /// Any code other than 2020 is passed to SetError without an entry.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            { 2020 /* SIL_ERR_USER_NOT_FOUND */, ErrorType.NotFound }
        };

        public GetUserGroupsHandler(IUserEngine userEngine, IGlobalEngine globalEngine)
        {
            this.userEngine = userEngine;
            this.globalEngine = globalEngine;
        }

        public GetGroupsListResult Handle(UserGroupsRequest request)
        {
            var result = new GetGroupsListResult();
            // Clamping runs first so the validation below sees the adjusted page size.
            request.ClampPageSize();

            // An invalid page returns early with whatever error IsPagingValid wrote into result,
            // before the engine is called.
            if (!request.IsPagingValid(result))
            {
                return result;
            }

            OutCollectionInfo collectionInfo = new OutCollectionInfo();
            // Copied to a local because the engine takes the ID by ref; any change the engine
            // makes does not reach the request.
            string id = request.Id;
            List<GroupDto> groups = this.userEngine.UserListMemberGroups(
                ref collectionInfo,
                ref id,
                request.Page,
                request.PerPage,
                false
            );

            if (groups != null)
            {
                // Checked against the collection info from the engine, so this check can fail only
                // after a successful fetch.
                if (!request.IsPageSizeValid(collectionInfo, result))
                {
                    return result;
                }

                result.Groups = groups;
                result.SetActualPaging(collectionInfo);
                result.SetActualSortedFields(collectionInfo);
            }
            else
            {
                // The global engine holds the error because a null list carries no details.
                result.SetError(
                    globalEngine.ErrorCode,
                    globalEngine.ErrorDescription,
                    _errorCodeMap
                );
            }

            return result;
        }
    }
}
