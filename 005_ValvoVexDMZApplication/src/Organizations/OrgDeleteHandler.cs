/*
 * Deletes an organization for an admin caller. The request must carry a non-blank OrgName, which
 * is passed with OrgId to the engine's delete call. The result carries only an error state, and no
 * error is set on success.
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
using ValvoVex.DMZ.ClassLib.Collections;

 namespace ValvoVex.DMZ.Application.Organizations
{
	public class OrgDeleteHandler : IRequestHandler<OrgDeleteRequest, HasErrorResult>
	{
		private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
		{
			{ resstring_en_US.ERR_REQUEST_ACCESS_DENIDED, ErrorType.Forbidden },
			{ 2692, ErrorType.DataValidationError},
			{ resstring_en_US.ERR_INVALID_ORGID, ErrorType.ParameterMessagingError},
		};

		private readonly IGlobalEngine _globalEngine;
		private readonly IOrgEngine _orgEngine;
		/// <summary>
		/// Supplies the localized message for the blank-name check.
		/// </summary>
		private readonly ISILGetMsg _i18N;
		private readonly IHandlerAccessChecker _accessChecker;

		public OrgDeleteHandler(IGlobalEngine globalEngine, IOrgEngine orgEngine, ISILGetMsg i18N, IHandlerAccessChecker accessChecker)
		{
			_globalEngine = globalEngine;
			_orgEngine = orgEngine;
			_i18N = i18N;
			_accessChecker = accessChecker;
		}

		public HasErrorResult Handle(OrgDeleteRequest request)
		{
			var result = new HasErrorResult();
			// check rights
			if (!_accessChecker.CheckUserHasMinPermission(result, UserPermissionType.Admin))
			{
				return result;
			}

			// Blank or whitespace names are rejected here, before the engine is called. The error
			// uses code 2692, which the map turns into a DataValidationError, and carries a
			// localized message.
			if (string.IsNullOrWhiteSpace(request.OrgName))
			{
				result.SetError(2692, _i18N.GetMsg(MessageIDs.IDS_ERROR_ORGID_CAN_NOT_BE_NULL_OR_EMPTY), _errorCodeMap);
				return result;
			}

			// A false return means the delete failed. The reason comes from the global engine's
			// last error.
			if (!_orgEngine.InstDelete(request.OrgId, request.OrgName))
			{
				result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
			}
			return result;

		}
	}
}
