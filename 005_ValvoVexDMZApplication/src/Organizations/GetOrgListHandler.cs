/*
 * Returns one page of organizations to admin callers. The request's paging is clamped and
 * validated before the engine is called. The engine fills an OutCollectionInfo with the paging and
 * sort it actually used, and that info is checked again and then copied into the response. Each
 * failed check has already written its error, so the response is returned at once.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Organizations;
using ValvoVex.DMZ.Application.Contracts.Request;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Organizations
{
	public class GetOrgListHandler : IRequestHandler<GetOrgListRequest, GetOrgListResult>
	{
		private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
		{
			{ resstring_en_US.ERR_REQUEST_ACCESS_DENIDED, ErrorType.Forbidden },
		};
		private readonly IOrgEngine _orgEngine;
		private readonly IGlobalEngine _globalEngine;
		private readonly IHandlerAccessChecker _accessChecker;

		public GetOrgListHandler(IOrgEngine orgEngine, IGlobalEngine globalEngine, IHandlerAccessChecker accessChecker)
		{
			_orgEngine = orgEngine;
			_globalEngine = globalEngine;
			_accessChecker = accessChecker;
		}

		public GetOrgListResult Handle(GetOrgListRequest request)
		{
			var response = new GetOrgListResult();
			if (!_accessChecker.CheckUserHasMinPermission(response, UserPermissionType.Admin))
			{
				return response;
			}

			// Clamping runs first so that the validation below sees the clamped page size.
			request.ClampPageSize();

			if (!request.IsPagingValid(response))
			{
				return response;
			}

			var info = new OutCollectionInfo();

			// info is passed by ref so the engine can report the paging and sort it applied. A
			// null list means the call failed.
			var list = _orgEngine.InstList(ref info, request.Page, request.PerPage, request.SortField, request.IsSortAscending());

			if (list != null)
			{
				// The page size is checked a second time, against the values the engine reported
				// in info.
				if (!request.IsPageSizeValid(info, response))
				{
					return response;
				}
				response.Orgs = list;
				response.SetActualPaging(info);
				response.SetActualSortedFields(info);
			}
			else
			{
				response.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
			}

			return response;
		}
	}
}
