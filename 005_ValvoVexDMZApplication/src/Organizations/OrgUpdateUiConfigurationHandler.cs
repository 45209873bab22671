/*
 * Chooses which message UI options an organization shows: ad hoc packages, file and folder, and
 * secure folder sharing. A request passes the admin check, an org check that also refuses org 0,
 * and a check on the option combination. The three flags are then folded into one numeric UI id,
 * which the engine receives as a string. On success the result echoes the three requested flags.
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
	public class OrgUpdateUiConfigurationHandler : IRequestHandler<OrgUpdateUiConfigurationRequest, OrgUpdateUiConfigurationResult>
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

		public OrgUpdateUiConfigurationHandler(IGlobalEngine globalEngine, IOrgEngine orgEngine, ISILGetMsg i18N, IHandlerAccessChecker accessChecker)
		{
			_globalEngine = globalEngine;
			_orgEngine = orgEngine;
			_i18N = i18N;
			_accessChecker = accessChecker;
		}

		public OrgUpdateUiConfigurationResult Handle(OrgUpdateUiConfigurationRequest request)
		{
			var result = new OrgUpdateUiConfigurationResult();
			// check rights
			if (!_accessChecker.CheckUserHasMinPermission(result, UserPermissionType.Admin))
			{
				return result;
			}

			if (!IsInstValid(result, request.OrgId))
			{
				return result;
			}

			if (!IsParametersValid(result, request))
			{
				return result;
			}

			int messageUI = GetMessageUiId(request);

			if (!_orgEngine.InstUpdateMsgUI(request.OrgId.ToString(), messageUI.ToString()))
			{
				result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
				return result;
			}

			result.OrgUiConfiguration = new OrgUiConfigurationDto
			{
				ShowAdHocPackage = request.ShowAdHocPackage,
				ShowFileAndFolder = request.ShowFileAndFolder,
				ShowSecureFolderSharing = request.ShowSecureFolderSharing
			};

			return result;
		}

		private bool IsInstValid(IHasErrorResult result, int orgId)
		{
			if (!_orgEngine.InstIdExists(orgId, false))
			{
				result.SetError(resstring_en_US.ERR_INVALID_ORGID, _i18N.GetMsg(resint_US.IDS_ERROR_INVALID_ORGID, orgId.ToString()),
					_errorCodeMap);
				return false;
			}

			// This runs after the existence check, so a nonexistent id reports ERR_INVALID_ORGID.
			// Only an existing org 0 gets the access-denied code, which the map turns into
			// Forbidden.
			if (orgId == 0)
			{
				result.SetError(resstring_en_US.ERR_REQUEST_ACCESS_DENIDED, _i18N.GetMsg(resint_US.IDS_ERROR_GLOBAL_ADMIN_CANNOT_MODIFY_ON_GLOBAL_ORG),
					_errorCodeMap);
				return false;
			}

			return true;
		}

		private bool IsParametersValid(IHasErrorResult result, OrgUpdateUiConfigurationRequest message)
		{
			// At least one option must be on. All three off is rejected with code 2850, which maps
			// to DataValidationError.
			if (!message.ShowAdHocPackage && !message.ShowSecureFolderSharing && !message.ShowFileAndFolder)
			{
				result.SetError(2850,
					_i18N.GetMsg(MessageIDs.IDS_ERROR_AT_LEAST_ONE_OF_THESE_OPTIONS_SHOULD_BE_ENABLE), _errorCodeMap);
				return false;
			}

			// Secure folder sharing requires file and folder. For example, ShowSecureFolderSharing
			// true with ShowFileAndFolder false fails even when ad hoc is on.
			if (message.ShowSecureFolderSharing && !message.ShowFileAndFolder)
			{
				result.SetError(2850,
					_i18N.GetMsg(MessageIDs.IDS_ERROR_SFS_WITH_FF_OPTION_ARE_NOT_ALLOWED), _errorCodeMap);
				return false;
			}

			return true;
		}
		/// <summary>
		/// Tests combinations from the most options down, and the first match wins. File and folder
		/// plus ad hoc, without sharing, gives 3. Ad hoc alone, or ad hoc with sharing, gives 2.
		/// File and folder alone gives 1.
		/// </summary>
		private int GetMessageUiId(OrgUpdateUiConfigurationRequest message)
		{
			// Only the all-off and sharing-alone combinations leave this at -1. IsParametersValid
			// rejects both, so Handle never sends -1 to the engine.
			int messageUI = -1;//deafult None
			if (message.ShowFileAndFolder && message.ShowSecureFolderSharing && message.ShowAdHocPackage)
			{
				messageUI = 5;//All
			}
			else
			{
				if (message.ShowFileAndFolder && message.ShowSecureFolderSharing)
				{
					messageUI = 4;//Reservéd
				}
				else
				{
					if (message.ShowFileAndFolder && message.ShowAdHocPackage)
					{
						messageUI = 3;//AdHoc & FF
					}
					else
					{
						if (message.ShowAdHocPackage)
						{
							messageUI = 2;//AdHoc
						}
						else
						{
							if (message.ShowFileAndFolder)
							{
								messageUI = 1;//FF
							}
						}
					}
				}
			}

			return messageUI;
		}
	}
}
