/*
 * Updates the password permission settings for an org admin or higher whose current institution id
 * is non-zero. The six request values go to the org engine in a single call, and a false return is
 * reported with the global engine's last error code and text. On success the result is mapped by
 * AutoMapper straight from the request, so it echoes what was sent rather than reading the
 * settings back.
 */
using AutoMapper;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Settings.Security.Password;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.SILText;
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Result.Errors;
using Error = ValvoVex.DMZ.Application.Result.Errors.Error;

namespace ValvoVex.DMZ.Application.Settings.Security.Password
{
	public class PasswordPermissionsUpdateHandler : BaseCheckPermissionHandler, IRequestHandler<PasswordPermissionsUpdateRequest, PasswordPermissionsUpdateResult>
	{
		readonly ICurrentUser _currentUser;
		readonly IOrgEngine _orgEngine;
		readonly IGlobalEngine _globalEngine;
		readonly ISILGetMsg _i18N;

		private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
		{
			{(int)Error.No_Error, ErrorType.Common},
			{(int)Error.SERVER_OBJECT_NOT_UPDATED, ErrorType.BadParameter},
			{(int)Error.NOT_CONFIGURED_FOR, ErrorType.Common}
		};

		public PasswordPermissionsUpdateHandler(
		   ICurrentUser currentUser,
		   IOrgEngine orgEngine,
		   IGlobalEngine globalEngine,
		   ISILGetMsg i18N) : base(i18N)
		{
			_currentUser = currentUser;
			_orgEngine = orgEngine;
			_globalEngine = globalEngine;
			// Kept for building the NOT_CONFIGURED_FOR message; the base class is given the same
			// instance.
			_i18N = i18N;
		}

		public PasswordPermissionsUpdateResult Handle(PasswordPermissionsUpdateRequest request)
		{
			var result = new PasswordPermissionsUpdateResult();

			if (!IsAllowedToUseEndpoint(result, () => _currentUser.IsOrgAdminOrHigher()))
			{
				return result;
			}

			// An InstID of 0 is refused before any change is attempted, and the message is built
			// from message 30202 with the id, here "0", as its argument.
			if (_currentUser.InstID == 0)
			{
				result.SetError((int)Error.NOT_CONFIGURED_FOR, _i18N.GetMsg(30202, _currentUser.InstID.ToString()), _errorCodeMap);
				return result;
			}

			var response = _orgEngine.ChangeXPasswordPermissions(
				request.AllowToChangeOwnPassword,
				request.PasswordChangeEmailNotificationType,
				request.AllowPasswordChangeRequests,
				request.PasswordEmailLinkMaxAge,
				request.IsRecaptchaRequired,
				request.IsSecurityQuestionsRequired);

			if (!response)
			{
				result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
				return result;
			}

			// This uses AutoMapper's static Mapper, so a mapping from the request type to
			// PasswordPermissionsDto must be configured before this line runs.
			result.PasswordPermissions = Mapper.Map<Contracts.Settings.Security.Password.PasswordPermissionsUpdateRequest, Contracts.Settings.Security.Password.PasswordPermissionsDto>(request);
			return result;
		}
	}
}
