/*
 * Sets the maximum total, end and temporary user counts for one organization. The admin check and
 * an org-existence check run first. The org id and the three counts are then converted to strings
 * for the engine call. On success the result echoes the requested counts, and any failure stops at
 * the step that wrote the error.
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
	public class OrgUpdateMaxUserCountsHandler : IRequestHandler<OrgUpdateMaxUserCountsRequest, OrgUpdateUserCountsResult>
	{
		private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
		{
			{ resstring_en_US.ERR_REQUEST_ACCESS_DENIDED, ErrorType.Forbidden },
			{ 2850, ErrorType.DataValidationError},
			{ resstring_en_US.ERR_INVALID_ORGID, ErrorType.ParameterMessagingError},
		};

		private readonly IGlobalEngine _globalEngine;
		private readonly IOrgEngine _orgEngine;
		private readonly ISILGetMsg _i18N;
		private readonly IHandlerAccessChecker _accessChecker;

		public OrgUpdateMaxUserCountsHandler(IGlobalEngine globalEngine, IOrgEngine orgEngine, ISILGetMsg i18N, IHandlerAccessChecker accessChecker)
		{
			_globalEngine = globalEngine;
			_orgEngine = orgEngine;
			_i18N = i18N;
			_accessChecker = accessChecker;
		}

		public OrgUpdateUserCountsResult Handle(OrgUpdateMaxUserCountsRequest request)
		{
			var result = new OrgUpdateUserCountsResult();
			// check rights
			if (!_accessChecker.CheckUserHasMinPermission(result, UserPermissionType.Admin))
			{
				return result;
			}

			if (!IsInstValid(result, request.OrgId))
			{
				return result;
			}

			// Each number goes in as its ToString form, so TotalUsers 50 becomes "50". If the
			// engine rejects the values, the reason comes back through the global engine error,
			// and the map turns code 2850 into a DataValidationError.
			if (!_orgEngine.InstUpdateMaximumUsers(request.OrgId.ToString(), request.TotalUsers.ToString(),
				request.EndUsers.ToString(), request.TempUsers.ToString(), false))
			{
				result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
				return result;
			}

			// The DTO is built from the request, not read back from the engine, so it shows the
			// values that were asked for.
			result.OrgMaxUserCounts = new OrgMaxUserCountsDto
			{
				EndUsers = request.EndUsers,
				TempUsers = request.TempUsers,
				TotalUsers = request.TotalUsers
			};

			return result;
		}

		/// <summary>
		/// Checks only that the id exists. On failure it records ERR_INVALID_ORGID with the id
		/// included in the localized text.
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
