/*
 * Creates a user expiration policy for an org admin or higher and returns it as read back from the
 * engine. Request fields that use -1, null or false for "off" are folded into a comma-separated
 * list of feature bit values. That list is passed to the engine's Add alongside the raw values. A
 * default id signals failure, as does a null read-back, and both report the global engine's last
 * error code and text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Settings.Security.UserAuth;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Application.Result.Errors;
using Error = ValvoVex.DMZ.Application.Result.Errors.Error;
using ValvoVex.DMZ.SILText;

namespace ValvoVex.DMZ.Application.Settings.Security.UserAuth
{
	public class ExpirationPolicyAddHandler : IRequestHandler<ExpirationPolicyAddRequest, ExpirationPolicyAddResult>
	{
		readonly ICurrentUser _currentUser;
		readonly IGlobalEngine _globalEngine;
		readonly IExpirationPolicyEngine _expirationPolicyEngine;
		readonly ISILGetMsg _i18N;

		private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
		{
			{(int)Error.No_Error, ErrorType.Common},
			{(int)Error.SERVER_OBJECT_NOT_UPDATED, ErrorType.BadParameter}
		};

		public ExpirationPolicyAddHandler(
		   ICurrentUser currentUser,
		   IGlobalEngine globalEngine,
		   IExpirationPolicyEngine expirationPolicyEngine,
		   ISILGetMsg i18N)
		{
			_currentUser = currentUser;
			_globalEngine = globalEngine;
			_expirationPolicyEngine = expirationPolicyEngine;
			_i18N = i18N;
		}

		public ExpirationPolicyAddResult Handle(ExpirationPolicyAddRequest request)
		{
			var result = new ExpirationPolicyAddResult();

			if (!_currentUser.IsOrgAdminOrHigher())
			{
				result.SetError((int)Error.AccessDenied, _i18N.GetMsg(90517), _errorCodeMap);
				return result;
			}

			var expirePolicy = GetBits(request);

			// A missing ExpireDate is sent as DateTime.MinValue, and whether the date counts is
			// carried by the 256 entry in the bits string. orgID is left at its default value and
			// the policy is created as removable.
			var expirationPolicyID = _expirationPolicyEngine
										.Add(
											name: request.Name,
											description: request.Description,
											bits: expirePolicy,
											expireDate: request.ExpireDate ?? DateTime.MinValue,
											creationExpireTime: request.CreationExpireTime,
											activityExpireTime: request.ActivityExpireTime,
											signonExpireNumber: request.SignonExpireNumber,
											expireWarnTime: request.ExpireWarnTime,
											orgID: default,
											removable: true);

			if (expirationPolicyID == default)
			{
				result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
				return result;
			}

			var expirationPolicy = _expirationPolicyEngine.GetDetails(expirationPolicyID);

			if (expirationPolicy != null)
			{
				result.ExpirationPolicy = expirationPolicy;
			}
			else
			{
				result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
			}

			return result;
		}

		/// <summary>
		/// Each enabled feature adds one power of two, always in this order: 256, 1, 2, 1024, 128,
		/// 4, 64. For example, ExpireDate set, CreationExpireTime 30, ExpirationNotice true and
		/// everything else off gives "256,1,64". With nothing enabled, the result is the empty
		/// string.
		/// </summary>
		private string GetBits(ExpirationPolicyAddRequest message)
		{
			var enabledFeatures = new List<int>();

			if (message.ExpireDate != null)
			{
				enabledFeatures.Add(GetPowValue(8));
			}

			if (message.CreationExpireTime != -1)
			{
				enabledFeatures.Add(GetPowValue(0));
			}

			if (message.ActivityExpireTime != -1)
			{
				enabledFeatures.Add(GetPowValue(1));
			}

			if (message.ExpireAfterActivityIncludesPkgs)
			{
				enabledFeatures.Add(GetPowValue(10));
			}

			if (message.SignonExpireNumber != -1)
			{
				enabledFeatures.Add(GetPowValue(7));
			}

			if (message.ExpireWarnTime != -1)
			{
				enabledFeatures.Add(GetPowValue(2));
			}

			if (message.ExpirationNotice)
			{
				enabledFeatures.Add(GetPowValue(6));
			}

			return String.Join(",", enabledFeatures.ToArray());
		}

		/// <summary>
		/// Math.Pow returns a double; the cast to int is exact for the exponents 0 to 10 used here,
		/// for example 2^10 gives 1024.
		/// </summary>
		private int GetPowValue(int value)
		{
			return (int)Math.Pow(2, value);
		}
	}
}
