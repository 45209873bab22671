/*
 * Returns one page of user expiration policies to an org admin or higher, checking the permission
 * itself and reporting Error.AccessDenied otherwise. The page size is clamped and the paging
 * validated before the engine's List runs. The collection info that List fills through its out
 * parameter is used to validate the page size again and to set the actual paging and sort fields
 * on the result. A null list is reported with the global engine's last error.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Settings.Security.UserAuth;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.SILText;
using ValvoVex.DMZ.Application.Result.Errors;
using Error = ValvoVex.DMZ.Application.Result.Errors.Error;

namespace ValvoVex.DMZ.Application.Settings.Security.UserAuth
{
	public class ExpirationPolicyListHandler : IRequestHandler<ExpirationPoliciesListRequest, ExpirationPoliciesListResult>
	{
		readonly IExpirationPolicyEngine _expirationPolicyEngine;
		readonly IGlobalEngine _globalEngine;
		readonly ICurrentUser _currentUser;
		readonly ISILGetMsg _i18N;

		private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
		{
			{(int)Error.No_Error, ErrorType.Common},
		};

		public ExpirationPolicyListHandler(
			IExpirationPolicyEngine expirationPolicyEngine,
			IGlobalEngine globalEngine,
			ICurrentUser currentUser,
			ISILGetMsg i18N)
		{
			_expirationPolicyEngine = expirationPolicyEngine;
			_globalEngine = globalEngine;
			_currentUser = currentUser;
			_i18N = i18N;
		}

		public ExpirationPoliciesListResult Handle(ExpirationPoliciesListRequest request)
		{
			var result = new ExpirationPoliciesListResult();

			if (!_currentUser.IsOrgAdminOrHigher())
			{
				result.SetError((int)Error.AccessDenied, _i18N.GetMsg(90517), _errorCodeMap);
				return result;
			}

			// Clamping happens before validation, so the paging check sees the corrected page
			// size.
			request.ClampPageSize();

			if (!request.IsPagingValid(result))
			{
				return result;
			}

			var list = _expirationPolicyEngine.List(
				out var outCollectionInfo,
				request.SortField,
				request.IsSortAscending(),
				request.Page,
				request.PerPage);

			if (list != null)
			{
				// This check depends on totals from the List call, and when it fails the result
				// carries no policies.
				if (!request.IsPageSizeValid(outCollectionInfo, result))
				{
					return result;
				}

				result.ExpirationPolicies = list;
				result.SetActualPaging(outCollectionInfo);
				result.SetActualSortedFields(outCollectionInfo);
			}
			else
			{
				result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
			}

			return result;
		}
	}
}
