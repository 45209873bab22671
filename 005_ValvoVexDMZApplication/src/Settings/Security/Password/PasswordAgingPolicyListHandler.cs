/*
 * Returns one page of password aging policies to an org admin or higher. The request's page size
 * is clamped and its paging checked before the engine is queried. The engine fills a collection
 * info object through an out parameter, and that object drives a second page size check as well as
 * the actual paging and sort fields echoed in the result. A null list is turned into an error
 * using the global engine's last error code and text.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Engine.CurUser;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Settings.Security.Password;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.SILText;
using ValvoVex.DMZ.Application.Result.Errors;
using Error = ValvoVex.DMZ.Application.Result.Errors.Error;

namespace ValvoVex.DMZ.Application.Settings.Security.Password
{
	public class PasswordAgingPolicyListHandler : BaseCheckPermissionHandler, IRequestHandler<PasswordAgingPoliciesListRequest, PasswordAgingPoliciesListResult>
	{
		readonly IPasswordAgingPolicyEngine _passwordAgingPolicyEngine;
		readonly IGlobalEngine _globalEngine;
		readonly ICurrentUser _currentUser;

		/// <summary>
		/// Only No_Error has an entry here, unlike the add and update handlers, which also map
		/// SERVER_OBJECT_NOT_UPDATED.
		/// </summary>
		private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
		{
			{(int)Error.No_Error, ErrorType.Common},
		};

		public PasswordAgingPolicyListHandler(
		   IPasswordAgingPolicyEngine passwordAgingPolicyEngine,
		   IGlobalEngine globalEngine,
		   ICurrentUser currentUser,
		   ISILGetMsg i18N) : base(i18N)
		{
			_passwordAgingPolicyEngine = passwordAgingPolicyEngine;
			_globalEngine = globalEngine;
			_currentUser = currentUser;
		}

		public PasswordAgingPoliciesListResult Handle(PasswordAgingPoliciesListRequest request)
		{
			var result = new PasswordAgingPoliciesListResult();

			if (!IsAllowedToUseEndpoint(result, () => _currentUser.IsOrgAdminOrHigher()))
			{
				return result;
			}

			// Clamping runs first so that IsPagingValid judges the adjusted page size rather than
			// the raw one.
			request.ClampPageSize();

			if (!request.IsPagingValid(result))
			{
				return result;
			}

			var list = _passwordAgingPolicyEngine.List(
				out var outCollectionInfo,
				request.SortField,
				request.IsSortAscending(),
				request.Page,
				request.PerPage);

			if (list != null)
			{
				// This check needs the totals the engine has just returned, so it can only run
				// after List; when it fails, the list is not attached to the result.
				if (!request.IsPageSizeValid(outCollectionInfo, result))
				{
					return result;
				}

				result.PasswordAgingPolicies = list;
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
