/*
 * Changes which password aging policy applies to a user permission class in the current org,
 * optionally applying it to existing users. It then returns the org's refreshed class-to-policy
 * assignments. Only org admins or higher pass the endpoint check. Both the change and the read
 * that follows report failure through IGlobalEngine's last error code and text, mapped with
 * _errorCodeMap.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Settings.Security.Password;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Settings.Security.Password
{
    public class UserClassPasswordAgingPolicyPatchHandler : BaseCheckPermissionHandler, IRequestHandler<UserClassPasswordAgingPolicyPatchRequest, UserClassPasswordAgingPolicyPatchResult>
    {
        private readonly ICurrentUser _currentUser;
        private readonly IGlobalEngine _globalEngine;
        private readonly IOrgEngine _orgEngine;

        /// <summary>
        /// Code 2020 maps to BadRequest and 2850 to UnprocessableEntity. Any other code is left to
        /// SetError.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            { 2020, ErrorType.BadRequest },
            { 2850, ErrorType.UnprocessableEntity }
        };

        public UserClassPasswordAgingPolicyPatchHandler(
            ICurrentUser currentUser,
            IGlobalEngine globalEngine,
            IOrgEngine orgEngine,
            ISILGetMsg i18N
        ) : base(i18N)
        {
            _currentUser = currentUser;
            _globalEngine = globalEngine;
            _orgEngine = orgEngine;
        }

        public UserClassPasswordAgingPolicyPatchResult Handle(UserClassPasswordAgingPolicyPatchRequest request)
        {
            UserClassPasswordAgingPolicyPatchResult result = new UserClassPasswordAgingPolicyPatchResult();

            if (IsAllowedToUseEndpoint(result, () => _currentUser.IsOrgAdminOrHigher()) == false)
                return result;

            // Returns false on failure and leaves the reason on IGlobalEngine for the SetError
            // call below.
            if (!_orgEngine.InstChangeUserClassPasswordPolicy(
                    _currentUser.InstID,
                    request.UserPermission,
                    request.PolicyId,
                    request.ApplyToExistingUsers)
            )
            {
                result.SetError(
                    _globalEngine.ErrorCode,
                    _globalEngine.ErrorDescription,
                    _errorCodeMap);
            }
            else
            {
                // Re-reads the assignments after the change so the response shows the stored
                // state. If this read returns null, the response is an error even though the
                // change above has already been applied.
                var classPolicyAccounts = _orgEngine.GetAccountUserPasswordAgingPolicy(_currentUser.InstID);
                
                if (classPolicyAccounts != null)
                {
                    result.UserClassPasswordAgingPolicy = classPolicyAccounts;
                }
                else 
                {
                    result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
                }
            }

            return result;
        }
    }
}
