/*
 * Creates a password aging policy for an org admin or higher and returns the stored policy as read
 * back from the engine. After the permission check the engine's Add is called, and a returned id
 * of zero counts as failure, in which case the error code and text come from the global engine's
 * last error. On success the policy is fetched with GetDetails, and its warn and grace values are
 * put back into the -1 convention that the request uses.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Settings.Security.Password;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.SILText;
using ValvoVex.DMZ.Application.Result.Errors;
using Error = ValvoVex.DMZ.Application.Result.Errors.Error;

namespace ValvoVex.DMZ.Application.Settings.Security.Password
{
	public class PasswordAgingPolicyAddHandler : BaseCheckPermissionHandler, IRequestHandler<PasswordAgingPolicyAddRequest, PasswordAgingPolicyAddResult>
	{
		readonly ICurrentUser _currentUser;
		readonly IGlobalEngine _globalEngine;
		readonly IPasswordAgingPolicyEngine _passwordAgingPolicyEngine;

		/// <summary>
		/// Passed to SetError so that engine error codes become result error types;
		/// SERVER_OBJECT_NOT_UPDATED is reported as a bad parameter.
		/// </summary>
		private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
		{
			{(int)Error.No_Error, ErrorType.Common},
			{(int)Error.SERVER_OBJECT_NOT_UPDATED, ErrorType.BadParameter}
		};

		public PasswordAgingPolicyAddHandler(
			ICurrentUser currentUser,
			IGlobalEngine globalEngine,
			IPasswordAgingPolicyEngine passwordAgingPolicyEngine,
			ISILGetMsg i18N) : base(i18N)
		{
			_currentUser = currentUser;
			_globalEngine = globalEngine;
			_passwordAgingPolicyEngine = passwordAgingPolicyEngine;
		}

		public PasswordAgingPolicyAddResult Handle(PasswordAgingPolicyAddRequest request)
		{
			var result = new PasswordAgingPolicyAddResult();

			if (!IsAllowedToUseEndpoint(result, () => _currentUser.IsOrgAdminOrHigher()))
			{
				return result;
			}

			// A warn or grace value of -1 means the feature is off, so each enabled flag is
			// derived from its value. For example, a PasswordAgeWarn of 7 sends true and 7, while
			// -1 sends false and -1.
			var id = _passwordAgingPolicyEngine.Add(
				request.Name,
				request.Description,
				request.PasswordAgeTime,
				(request.PasswordAgeWarn != -1),
				request.PasswordAgeWarn,
				(request.PasswordAgeGrace != -1),
				request.PasswordAgeGrace,
				0,
				true);

			if (id == 0)
			{
				result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
				return result;
			}

			var passwordAgingPolicy = _passwordAgingPolicyEngine.GetDetails(id);

			if (passwordAgingPolicy != null)
			{
				// A disabled setting is reported as -1 whatever number the engine stored, which
				// matches the request's convention.
				if (!passwordAgingPolicy.PasswordAgeWarnEnabled)
				{
					passwordAgingPolicy.PasswordAgeWarn = -1;
				}

				if (!passwordAgingPolicy.PasswordAgeGraceEnabled)
				{
					passwordAgingPolicy.PasswordAgeGrace = -1;
				}
				
				result.PasswordAgingPolicy = passwordAgingPolicy;
			}
			else
			{
				result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
			}

			return result;
		}
	}
}
