/*
 * Turns on or off whether org admins may reset passwords in one organization. After the admin
 * permission check, the org id must exist, and then the engine applies the flag. On success the
 * result echoes the requested setting instead of reading it back from the engine. Each failed step
 * writes its error into the result and returns at once.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Organizations;
using ValvoVex.DMZ.Application.Contracts.Reports;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.ClassLib;

 namespace ValvoVex.DMZ.Application.Organizations
{
	public class OrgUpdateAdminResetPasswordSettingsHandler : IRequestHandler<OrgUpdateAdminPasswordResetSettingsRequest, OrgUpdateAdminPasswordResetSettingsResult>
	{
		private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
		{
			{ resstring_en_US.ERR_REQUEST_ACCESS_DENIDED, ErrorType.Forbidden },
			{ resstring_en_US.ERR_INVALID_ORGID, ErrorType.ParameterMessagingError},
		};

		private readonly IGlobalEngine _globalEngine;
		private readonly IOrgEngine _orgEngine;
		private readonly ISILGetMsg _i18N;
		private readonly IHandlerAccessChecker _accessChecker;

		public OrgUpdateAdminResetPasswordSettingsHandler(IGlobalEngine globalEngine, IOrgEngine orgEngine, ISILGetMsg i18N, IHandlerAccessChecker accessChecker)
		{
			_globalEngine = globalEngine;
			_orgEngine = orgEngine;
			_i18N = i18N;
			_accessChecker = accessChecker;
		}

		public OrgUpdateAdminPasswordResetSettingsResult Handle(OrgUpdateAdminPasswordResetSettingsRequest request)
		{
			var result = new OrgUpdateAdminPasswordResetSettingsResult();
			// check rights
			if (!_accessChecker.CheckUserHasMinPermission(result, UserPermissionType.Admin))
			{
				return result;
			}

			// This check runs before the update. An unknown id is reported with ERR_INVALID_ORGID
			// and a message that includes the id, and the engine update is never attempted.
			if (!IsInstValid(result, request.OrgId))
			{
				return result;
			}

			if (!_orgEngine.InstChangeAllowOrgAdminsPasswordReset(request.OrgId, request.EnableAdminPasswordReset))
			{
				result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
				return result;
			}

			result.OrgAdminPasswordResetSettings = new OrgAdminPasswordResetSettingsDto
			{
				EnableAdminPasswordReset = request.EnableAdminPasswordReset
			};

			return result;
		}

		/// <summary>
		/// Returns true when the id exists. Otherwise it records ERR_INVALID_ORGID, mapped to
		/// ParameterMessagingError, with a localized message containing the id (for example 42 for
		/// OrgId 42), and returns false.
		/// </summary>
		private bool IsInstValid(IHasErrorResult result, int orgId)
		{
			if (_orgEngine.InstIdExists(orgId, false))
			{
				return true;
			}

			result.SetError(resstring_en_US.ERR_INVALID_ORGID,
				 _i18N.GetMsg(resint_US.IDS_ERROR_INVALID_ORGID, orgId.ToString()),
				 _errorCodeMap);
			return false;
		}
	}
}
