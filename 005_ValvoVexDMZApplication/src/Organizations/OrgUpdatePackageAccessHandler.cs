/*
 * Updates two messaging options for an organization: whether admins get package access, and
 * whether ad hoc transfer entries show in the log. The admin check and the org-existence check run
 * first. The org id is then translated for the engine, with org 0 plus the apply-to-all flag sent
 * as -1. On success the result echoes the requested options.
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
	public class OrgUpdatePackageAccessHandler : IRequestHandler<OrgUpdatePackageAccessRequest, OrgUpdatePackageAccessResult>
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

		public OrgUpdatePackageAccessHandler(IGlobalEngine globalEngine, IOrgEngine orgEngine, ISILGetMsg i18N, IHandlerAccessChecker accessChecker)
		{
			_globalEngine = globalEngine;
			_orgEngine = orgEngine;
			_i18N = i18N;
			_accessChecker = accessChecker;
		}

		public OrgUpdatePackageAccessResult Handle(OrgUpdatePackageAccessRequest request)
		{
			var result = new OrgUpdatePackageAccessResult();
			// check rights
			if (!_accessChecker.CheckUserHasMinPermission(result, UserPermissionType.Admin))
			{
				return result;
			}

			// Validation uses the request's OrgId, not the translated value. Org 0 must therefore
			// pass the existence check before the apply-to-all path can run.
			if (!IsInstValid(result, request.OrgId))
			{
				return result;
			}

			// OrgId 0 with ApplyToAllOrganizations true sends -1. OrgId 0 without the flag sends
			// 0, and OrgId 7 sends 7 whatever the flag says.
			int orgId0PackageAccess = request.OrgId == 0 && request.ApplyToAllOrganizations ? -1 : request.OrgId;
			if (!_orgEngine.InstUpdateMessagingOpts(orgId0PackageAccess,
				request.ShowAdHocTransferEntriesInLog,
				request.AdminPackageAccess))
			{
				result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
				return result;
			}

			result.OrgAdminPackageAccessSettings = new OrgAdminPackageAccessSettingsDto
			{
				AdminPackageAccess = request.AdminPackageAccess,
				ShowAdHocTransferEntriesInLog = request.ShowAdHocTransferEntriesInLog
			};

			return result;
		}

		/// <summary>
		/// Only existence is checked here. Unlike the UI configuration handler, org 0 is not
		/// rejected.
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
