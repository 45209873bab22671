/*
 * Lists the members of a group one page at a time. Handle clamps and validates paging, then calls
 * UserGroupListMembers with the id as a string and an OutCollectionInfo that the engine fills. A
 * null list reports the IGlobalEngine error, with code 2020 classed as ObjectNotFound.
 */
namespace ValvoVex.DMZ.Application.Groups;
using global::ValvoVex.DMZ.Application.Contracts.Groups;
using global::ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using global::ValvoVex.DMZ.ClassLib;
using global::ValvoVex.DMZ.Application.Contracts.Request;
using global::ValvoVex.DMZ.Application.Contracts.Result;
using Errors = global::ValvoVex.DMZ.Application.Contracts.Result.Errors;
using System.Collections.Generic;

public class ListGroupMembersHandler : IRequestHandler<GetGroupMemberListRequest, GetGroupMemberListResult>
{
    private readonly IUserGroupEngine userGroupEngine;
    private readonly IGlobalEngine globalEngine;

    private readonly Dictionary<int, Errors.ErrorType> _errorCodeMap = new()
    {
        { 2020, Errors.ErrorType.ObjectNotFound }
    };

    public ListGroupMembersHandler(IUserGroupEngine userGroupEngine, IGlobalEngine globalEngine)
    {
        this.userGroupEngine = userGroupEngine;
        this.globalEngine = globalEngine;
    }

    public GetGroupMemberListResult Handle(GetGroupMemberListRequest request)
    {
        var result = new GetGroupMemberListResult();

        // Clamping first means IsPagingValid judges the adjusted page size.
        request.ClampPageSize();
        if (!request.IsPagingValid(result))
            return result;

        var output = new OutCollectionInfo();

        var users = userGroupEngine.UserGroupListMembers(request.Id.ToString(), ref output, request.Page, request.PerPage);
        if (users != default)
        {
            // Actual paging is copied before the page-size check, so a result rejected by
            // IsPageSizeValid still carries the engine's paging figures but no Users.
            result.SetActualPaging(output);

            if (!request.IsPageSizeValid(output, result))
                return result;

            result.Users = users;
        }
        else
        {
            result.SetError(globalEngine.ErrorCode, globalEngine.ErrorDescription, _errorCodeMap);
        }

        return result;
    }
}
