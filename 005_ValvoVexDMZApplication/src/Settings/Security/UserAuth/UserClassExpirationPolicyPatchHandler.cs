/*
 * Assigns an expiration policy to a user class in the current user's institution and returns the
 * institution's resulting user expiration policy settings. Only an org admin or higher may call
 * it. The change goes through InstChangeUserClassExpirationPolicy, together with the request's
 * flag for applying it to existing users. A false return or a null read-back is reported with the
 * global engine's last error code and text.
 */
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Settings.Security.UserAuth;
using ValvoVex.DMZ.ClassLib;
using System.Collections.Generic;
using ValvoVex.DMZ.SILText;
using ValvoVex.DMZ.Application.Result.Errors;
using Error = ValvoVex.DMZ.Application.Result.Errors.Error;

namespace ValvoVex.DMZ.Application.Settings.Security.UserAuth
{
	public class UserClassExpirationPolicyPatchHandler : IRequestHandler<UserClassExpirationPolicyPatchRequest, UserClassExpirationPolicyPatchResult>
	{
		readonly ICurrentUser _currentUser;
		readonly IGlobalEngine _globalEngine;
		readonly IOrgEngine _orgEngine;
		readonly ISILGetMsg _i18N;

		private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
		{
			{(int)Error.No_Error, ErrorType.Common},
			{(int)Error.SERVER_OBJECT_NOT_UPDATED, ErrorType.BadParameter}
		};

		public UserClassExpirationPolicyPatchHandler(
			ICurrentUser currentUser,
			IGlobalEngine globalEngine,
			IOrgEngine orgEngine,
			ISILGetMsg i18N)
		{
			_currentUser = currentUser;
			_globalEngine = globalEngine;
			_orgEngine = orgEngine;
			_i18N = i18N;
		}

		public UserClassExpirationPolicyPatchResult Handle(UserClassExpirationPolicyPatchRequest request)
		{
			var result = new UserClassExpirationPolicyPatchResult();

			if (!_currentUser.IsOrgAdminOrHigher())
			{
				result.SetError((int)Error.AccessDenied, _i18N.GetMsg(90517), _errorCodeMap);
				return result;
			}

			// The request's user permission, policy id and apply flag are passed through here
			// without any checks.
			var success = _orgEngine.InstChangeUserClassExpirationPolicy(_currentUser.InstID,
										request.UserPermission,
										request.PolicyId,
										request.ApplyToExistingUsers);

			if (!success)
			{
				result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
				return result;
			}

			// The settings are read back after the change, so the result reflects what the engine
			// stored rather than what was requested.
			var dto = _orgEngine.GetAccountUserExpirationPolicy(_currentUser.InstID);

			if (dto != null)
			{
				result.UserClassExpirationPolicy = dto;
			}
			else
			{
				result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
			}

			return result;
		}
	}
}
