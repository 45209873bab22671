/*
 * Creates a user group and returns its details. Handle copies the request's name and description
 * into locals and passes them by ref to UserGroupAdd, along with empty id and vendor-name locals.
 * The id the engine writes back is the success signal, and a non-empty id leads to a second engine
 * call that loads the new group's details.
 */
namespace ValvoVex.DMZ.Application.Groups
{
    using System.Collections.Generic;
    using global::ValvoVex.DMZ.Application.Contracts.Groups;
    using global::ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
    using global::ValvoVex.DMZ.Application.Contracts.Result;
    using global::ValvoVex.DMZ.ClassLib;
    using Errors = Contracts.Result.Errors;

#nullable enable
    public class GroupAddHandler : IRequestHandler<GroupAddRequest, GetGroupResult>
    {
        private readonly IUserGroupEngine _userGroupEngine;
        private readonly IGlobalEngine _globalEngine;

        private readonly Dictionary<int, Errors.ErrorType> _errorCodeMap = new()
        {
            { 2020, Errors.ErrorType.Fatal },
            { 3108, Errors.ErrorType.Validation },
            { 3112, Errors.ErrorType.Syntax }
        };

        public GroupAddHandler(IUserGroupEngine userGroupEngine, IGlobalEngine globalEngine)
        {
            _userGroupEngine = userGroupEngine;
            _globalEngine = globalEngine;
        }

        public GetGroupResult Handle(GroupAddRequest request)
        {
            var result = new GetGroupResult();

            var id = "";
            var vendUserGroupStoreName = "";
            var vendUserGroupName = "";
            // Because these are locals, anything the engine writes back through ref stays here and
            // does not change the request.
            var groupName = request.Name;
            var description = request.Description;

            _userGroupEngine.UserGroupAdd(ref groupName, ref description, ref id, ref vendUserGroupStoreName, ref vendUserGroupName);
            // The return value of UserGroupAdd is not used, so an id that is still empty after the
            // call is taken as failure.
            if (string.IsNullOrEmpty(id))
            {
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
            }
            else
            {
                result.Group = _userGroupEngine.UserGroupGetDetails(id);
            }
            return result;
        }
    }
}
