/*
 * Returns one page of users filtered by permission, status, organisation, username, full name and
 * email, with optional exact matching and sorting. Paging is clamped and validated before the
 * engine call. OutCollectionInfo, filled by the engine, supplies the actual paging and sort fields
 * copied onto the result. When the engine returns null, the global engine's error is recorded,
 * with only code 2020 treated as NotFound.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Users;
using ValvoVex.DMZ.ClassLib;
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Users
{
    public class ListUsersHandler : IRequestHandler<UserListRequest, UserListResult>
    {
        private readonly IUserEngine userEngine;
        private readonly IGlobalEngine globalEngine;

        public ListUsersHandler(IUserEngine userEngine, IGlobalEngine globalEngine)
        {
            this.userEngine = userEngine;
            this.globalEngine = globalEngine;
        }

        public UserListResult Handle(UserListRequest request)
        {
            var result = new UserListResult();
            // Clamping must come before IsPagingValid so that an oversized page is trimmed rather
            // than rejected.
            request.ClampPageSize();

            if (!request.IsPagingValid(result))
            {
                return result;
            }

            OutCollectionInfo collectionInfo = new OutCollectionInfo();
            // Enum filters are passed as their integer values in text, so a Permission whose
            // underlying value is 2 is sent as "2". OrgId is passed as text as well. Unlike the
            // groups handler, collectionInfo is passed without ref.
            IEnumerable<SILUser> users = userEngine.UserList(
                collectionInfo,
                request.Page,
                request.PerPage,
                request.SortField,
                request.IsSortAscending(),
                "",
                ((int)request.Permission).ToString(),
                ((int)request.Status).ToString(),
                "",
                "",
                false,
                request.OrgId.ToString(),
                request.Username,
                request.FullName,
                request.Email,
                request.IsExactMatch
            );

            if (users != null)
            {
                // This check uses the totals the engine returned, so a page found to be out of
                // range ends with the error set by IsPageSizeValid and no users.
                if (!request.IsPageSizeValid(collectionInfo, result))
                {
                    return result;
                }

                result.Users = users;
                result.SetActualPaging(collectionInfo);
                result.SetActualSortedFields(collectionInfo);
            }
            else
            {
                // No code map is used here; GetErrorType supplies the category directly.
                result.SetError(
                    GetErrorType(globalEngine.ErrorCode),
                    globalEngine.ErrorDescription
                );
            }

            return result;
        }

        /// <summary>
        /// Only 2020 has a category; every other code gives ErrorType.None.
        /// </summary>
        private static ErrorType GetErrorType(int errorCode)
        {
            if (errorCode == 2020 /*SIL_ERR_USER_NOT_FOUND*/)
            {
                return ErrorType.NotFound;
            }
            return ErrorType.None;
        }
    }
}
