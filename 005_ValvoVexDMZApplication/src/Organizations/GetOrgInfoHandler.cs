/*
 * Answers a request for one organization's details. The caller needs admin rights only when the
 * full field set is requested. The org engine is then asked for the record, and either the record
 * or the engine's last error goes into the result.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Organizations;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Organizations
{
	public class GetOrgInfoHandler : IRequestHandler<OrgInfoRequest, OrgInfoResult>
	{
		/// <summary>
		/// Maps engine error codes to the result error type that SetError records. Only the
		/// invalid-org-id code is mapped here.
		/// </summary>
		private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
		{
			{ resstring_en_US.ERR_INVALID_ORGID, ErrorType.ParameterMessagingError },

		};
		private readonly IOrgEngine _orgEngine;
		private readonly IGlobalEngine _globalEngine;
		private readonly IHandlerAccessChecker _accessChecker;

		public GetOrgInfoHandler(IOrgEngine orgEngine, IGlobalEngine globalEngine, IHandlerAccessChecker accessChecker)
		{
			_orgEngine = orgEngine;
			_globalEngine = globalEngine;
			_accessChecker = accessChecker;
		}

		public OrgInfoResult Handle(OrgInfoRequest request)
		{
			var result = new OrgInfoResult();
			// The permission check is skipped when IncludeAllFields is false, so any caller can
			// read the basic info.
			if (request.IncludeAllFields && !_accessChecker.CheckUserHasMinPermission(result, UserPermissionType.Admin))
			{
				return result;
			}

			var orgInfo = _orgEngine.InstGetInfo(request.OrgId, "", request.IncludeAllFields);
			if (orgInfo != null)
			{
				result.OrgInfo = orgInfo;

			}
			else
			{
				// A null record is the failure signal. The code and description are read from the
				// global engine right after the call that set them.
				result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
			}
			return result;
		}
	}
}
