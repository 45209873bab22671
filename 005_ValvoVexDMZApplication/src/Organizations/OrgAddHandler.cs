/*
 * Creates an organization for an admin caller and returns its full details. The engine's add call
 * returns the new id. A default organization is then set up if none exists yet, and the new record
 * is read back with all fields. A failure at either engine step copies the global engine's error
 * code and description into the result through the local code map.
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
	public class OrgAddHandler : IRequestHandler<OrgAddRequest, OrgInfoResult>
	{
		/// <summary>
		/// Lists the engine error codes this handler expects, each mapped to the error type that
		/// SetError should record.
		/// </summary>
		private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
		{
			{ resstring_en_US.ERR_REQUEST_ACCESS_DENIDED, ErrorType.Forbidden },
			{ 2684, ErrorType.DataValidationError },
			{ 2076, ErrorType.DataValidationError},
			{ 2972, ErrorType.DataValidationError},
			{ 2680, ErrorType.DataValidationError},
			{ 2692, ErrorType.DataValidationError},
			{ 2526, ErrorType.DataValidationError},
			{ 3400, ErrorType.Forbidden},
			{ resstring_en_US.ERR_INVALID_ORGID, ErrorType.ParameterMessagingError},

		};
		private readonly IGlobalEngine _globalEngine;
		private readonly IOrgEngine _orgEngine;
		private readonly IHandlerAccessChecker _accessChecker;

		public OrgAddHandler(IGlobalEngine globalEngine, IOrgEngine orgEngine, IHandlerAccessChecker accessChecker)
		{
			_globalEngine = globalEngine;
			_orgEngine = orgEngine;
			_accessChecker = accessChecker;
		}


		public OrgInfoResult Handle(OrgAddRequest request)
		{
			var result = new OrgInfoResult();
			// check rights
			if (!_accessChecker.CheckUserHasMinPermission(result, UserPermissionType.Admin))
			{
				return result;
			}

			int orgId = _orgEngine.InstAdd(request.Name, request.ShortName, request.PassPhrase, request.PassPhrase, "",
											request.TechName, request.TechPhone, request.TechEmail, "");
			// A negative id is the engine's failure signal. The method returns here, so no default
			// org is set and nothing is read back.
			if (orgId < 0)
			{
				result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
				return result;
			}

			_orgEngine.SetDefaultOrgIfNotExists(orgId);

			var orgInfo = _orgEngine.InstGetInfo(orgId, "", true);
			if (orgInfo != null)
			{
				result.OrgInfo = orgInfo;

			}
			else
			{
				// The organization was already added by this point. This branch only reports the
				// failed read-back and does not undo the add.
				result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
			}
			return result;
		}

	}
}
