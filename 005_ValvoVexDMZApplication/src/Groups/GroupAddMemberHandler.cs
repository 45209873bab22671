/*
 * Adds users to a group one at a time and, if every addition succeeds, returns the group's member
 * list by delegating to the injected GetGroupMemberListRequest handler. A failure leaves earlier
 * additions in place and reports the error held by IGlobalEngine, classified through
 * _errorCodeMap.
 */
namespace ValvoVex.DMZ.Application.Groups
{
    using System.Collections.Generic;
    using System.Linq;
    using global::ValvoVex.DMZ.Application.Contracts.Groups;
    using global::ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
    using global::ValvoVex.DMZ.Application.Contracts.Request;
    using global::ValvoVex.DMZ.Application.Contracts.Result;
    using global::ValvoVex.DMZ.ClassLib;
    using Errors = Contracts.Result.Errors;

#nullable enable
    public class GroupAddMemberHandler : IRequestHandler<GroupAddMemberRequest, GetGroupMemberListResult>
    {
        private readonly IUserEngine _userEngine;
        private readonly IGlobalEngine _globalEngine;
        private readonly IRequestHandler<GetGroupMemberListRequest, GetGroupMemberListResult> _getGroupMemberListHandler;

        private readonly Dictionary<int, Errors.ErrorType> _errorCodeMap = new()
        {
            { 2020, Errors.ErrorType.Fatal },
            { 3116, Errors.ErrorType.ObjectNotFound },
            { 2010, Errors.ErrorType.Validation }
        };

        public GroupAddMemberHandler(IUserEngine userEngine, IGlobalEngine globalEngine, IRequestHandler<GetGroupMemberListRequest, GetGroupMemberListResult> getGroupMemberListHandler)
        {
            _userEngine = userEngine;
            _globalEngine = globalEngine;
            _getGroupMemberListHandler = getGroupMemberListHandler;
        }

        public GetGroupMemberListResult Handle(GroupAddMemberRequest request)
        {
            var result = new GetGroupMemberListResult();

            // All stops at the first false, so users after a failing one are not tried. A null
            // UserIds makes one call with an empty user id, while an empty array makes no calls
            // and counts as success.
            if ((request.UserIds ?? new[] { "" }).All(userId => _userEngine.UserGroupMemberAdd(request.Id, userId)))
            {
                // The list handler's result replaces the local one. Only Id is set on the new
                // request, so page and page size keep their defaults.
                result = _getGroupMemberListHandler.Handle(new GetGroupMemberListRequest { Id = request.Id });
            }
            else
            {
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
            }

            return result;
        }
    }
}
