/*
 * Puts the current user into the system-admin role, or into the org-admin role for the requested
 * org, and returns the resulting permission or an error. Handle runs three gates in order: the
 * inherited endpoint permission check, a check that the org exists, then the role switch on
 * ICurrentUser. Each failure is written into the same result object, which is returned at once.
 */
using System.Collections.Generic;
using AutoMapper;
using ValvoVex.DMZ.Application.Contracts.Auth;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Organizations;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Auth
{
    public class ActAsAdminHandler : BaseCheckPermissionHandler, IRequestHandler<OrgRequest, ActAsAdminResult>
    {
        private readonly ICurrentUser _user;
        private readonly IOrgEngine _orgEngine;
        private readonly ISILGetMsg _getMsg;

        /// <summary>
        /// SetError uses this to turn an engine error code into an ErrorType; only these two codes
        /// are listed here.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            {2020, ErrorType.Forbidden},
            {2072, ErrorType.ValidationError},
        };

        public ActAsAdminHandler(ICurrentUser user, IOrgEngine orgEngine, ISILGetMsg getMsg) : base(getMsg)
        {
            _user = user;
            _orgEngine = orgEngine;
            _getMsg = getMsg;
        }

        public ActAsAdminResult Handle(OrgRequest request)
        {
            var result = new ActAsAdminResult();
            // Only a system admin or higher, or a system admin already acting as an org admin,
            // passes; otherwise the base class fills the result with its error.
            if (!IsAllowedToUseEndpoint(result, () => _user.IsSysAdminOrHigher() || _user.IsSysAdminActingAsAnOrgAdmin()))
            {
                return result;
            }

            if (!_orgEngine.InstIdExists(request.OrgId, false))
            {
                // Failure gives code 2072, which the map marks as ValidationError, with message
                // 30202 formatted with the requested id.
                result.SetError(2072, _getMsg.GetMsg(30202, request.OrgId.ToString()), _errorCodeMap);
                return result;
            }

            // OrgId 0 selects the system-admin role and any other id the org-admin role for that
            // org, so 0 reaches this point only if InstIdExists accepted it above.
            bool success = request.OrgId == 0 ? _user.BecomeSysAdmin(true) : _user.BecomeInstAdmin(request.OrgId, true, true);
            if (success)
            {
                result.ActAsAdmin = new ActAsAdminDto
                {
                    OrgId = request.OrgId,
                    Permission = _user.Permission,
                };
            }
            else
            {
                // The cause of a failed switch is read from the user object, which the Become
                // calls leave holding the code and description.
                result.SetError(_user.ErrorCode, _user.ErrorDescription, _errorCodeMap);
            }

            return result;
        }
    }
}
