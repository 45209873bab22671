/*
 * Adds a remote host access rule to the current user's institution and returns the stored rule.
 * The caller must be an org admin or higher; this handler checks that itself and sets
 * Error.AccessDenied when the check fails. The engine is first asked for the priority positions
 * available for the request's permit type. The chosen position is passed as a string to
 * InstAddHostAccess, and any returned id other than -1 is used to read the rule back.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Settings.Security.Password;
using ValvoVex.DMZ.Application.Contracts.Settings.Security.RemoteAccess;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.SILText;
using ValvoVex.DMZ.Application.Result.Errors;
using Error = ValvoVex.DMZ.Application.Result.Errors.Error;

namespace ValvoVex.DMZ.Application.Settings.Security.RemoteAccess
{
	public class RemoteAccessRuleAddHandler : IRequestHandler<RemoteAccessRuleAddRequest, RemoteAccessRuleAddResult>
	{
		readonly ICurrentUser _currentUser;
		readonly IGlobalEngine _globalEngine;
		readonly IOrgEngine _orgEngine;
		readonly ISILGetMsg _i18N;


		/// <summary>
		/// Host name or IP problems become bad parameters, and an object that already exists
		/// becomes a conflict.
		/// </summary>
		private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
		{
			{(int)Error.No_Error, ErrorType.Common},
			{(int)Error.SERVER_INVALID_HOST_NAME, ErrorType.BadParameter},
			{(int)Error.SERVER_INVALID_HOST_IP, ErrorType.BadParameter},
			{(int)Error.SERVER_INVALID_HOST_NAME_OR_IP, ErrorType.BadParameter},
			{(int)Error.SERVER_OBJECT_ALREADY_EXISTS, ErrorType.Conflict},
		};

		public RemoteAccessRuleAddHandler(
			ICurrentUser currentUser,
			IGlobalEngine globalEngine,
			IOrgEngine orgEngine,
			ISILGetMsg i18N)
		{
			_currentUser = currentUser;
			_globalEngine = globalEngine;
			_orgEngine = orgEngine;
			_i18N = i18N;
		}

		public RemoteAccessRuleAddResult Handle(RemoteAccessRuleAddRequest request)
		{
			var result = new RemoteAccessRuleAddResult();

			if (!_currentUser.IsOrgAdminOrHigher())
			{
				result.SetError((int)Error.AccessDenied, _i18N.GetMsg(90517), _errorCodeMap);
				return result;
			}

			// Positions depend on the permit type, so they are fetched for that type. The enum is
			// sent as its integer in string form, so an enum value of 2 is sent as "2".
			var hostPos = _orgEngine.InstGetHostAccessPriorityValues(_currentUser.InstID, ((int)request.PermitType).ToString());

			var priority = "";

			// Highest, High and Low map to the new highest, middle and lowest positions. Any other
			// enum value leaves priority as the empty string, and that empty string is still
			// passed on as the position.
			switch (request.Priority)
			{
				case RemoteAccessRulePriorities.Highest:
					{
						priority = hostPos.NewHighest.ToString();
						break;
					}
				case RemoteAccessRulePriorities.High:
					{
						priority = hostPos.NewMiddle.ToString();
						break;
					}
				case RemoteAccessRulePriorities.Low:
					{
						priority = hostPos.NewLowest.ToString();
						break;
					}
			}

			var id = _orgEngine.InstAddHostAccess(
				instid: _currentUser.InstID,
				rule: ((int)request.Rule).ToString(),
				host: request.Host,
				permit_type: (int)request.PermitType,
				position: priority,
				comment: request.Comment);

			// A return of -1 marks a failed insert, and the error is then read from the global
			// engine.
			if (id != -1)
			{
				result.RemoteAccessRule = _orgEngine.InstGetHostAccess(instid: _currentUser.InstID, id: id);
			}
			else
			{
				result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
			}

			return result;
		}
	}
}
