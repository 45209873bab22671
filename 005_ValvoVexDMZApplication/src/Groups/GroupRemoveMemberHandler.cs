/*
 * Removes one user from a group, then returns the refreshed member list from the injected list
 * handler. If UserGroupMemberDelete returns false, the result instead carries the error code and
 * description left in IGlobalEngine, with both mapped codes classed as ObjectNotFound.
 */
namespace ValvoVex.DMZ.Application.Groups;

using global::ValvoVex.DMZ.Application.Contracts.Groups;
using global::ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using global::ValvoVex.DMZ.Application.Contracts.Result;
using global::ValvoVex.DMZ.ClassLib;
using Errors = global::ValvoVex.DMZ.Application.Contracts.Result.Errors;
using System.Collections.Generic;

public class GroupRemoveMemberHandler : IRequestHandler<GroupRemoveMemberRequest, GetGroupMemberListResult>
{
    private readonly IUserEngine _userEngine;
    private readonly IGlobalEngine _globalEngine;
    private readonly IRequestHandler<GetGroupMemberListRequest, GetGroupMemberListResult> _getGroupMemberListHandler;

    private readonly Dictionary<int, Errors.ErrorType> _errorCodeMap = new()
        {
            { 2020, Errors.ErrorType.ObjectNotFound },
            { 3116, Errors.ErrorType.ObjectNotFound }
        };
    public GroupRemoveMemberHandler(IUserEngine userEngine,
        IGlobalEngine globalEngine,
        IRequestHandler<GetGroupMemberListRequest, GetGroupMemberListResult> getGroupMemberListHandler)
    {
        _userEngine = userEngine;
        _globalEngine = globalEngine;
        _getGroupMemberListHandler = getGroupMemberListHandler;
    }

    public GetGroupMemberListResult Handle(GroupRemoveMemberRequest request)
    {
        // The removal runs before the result is created, and on success that fresh result object
        // is discarded and replaced by the list handler's output.
        var userRemoved = _userEngine.UserGroupMemberDelete(request.Id, request.UserId, false);

        var result = new GetGroupMemberListResult();
        if (userRemoved)
        {
            // Only Id is set, so paging on the list request keeps its default values.
            result = _getGroupMemberListHandler.Handle(new GetGroupMemberListRequest
            {
                Id = request.Id
            });
        }
        else
        {
            result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
        }

        return result;
    }
}
