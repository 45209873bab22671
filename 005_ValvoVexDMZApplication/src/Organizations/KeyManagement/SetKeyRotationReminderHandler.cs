/*
 * Stores a key rotation reminder date for an organization through the org engine. It first runs
 * the usual four access checks and then rejects a date that lies in the past. The engine returns
 * the stored date, and DateTime.MinValue from it signals failure. In that case the engine's last
 * error code and description are mapped through the local code table.
 */
using System;
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Crosscutting.Features;

namespace ValvoVex.DMZ.Application.Organizations.KeyManagement
{
  public class SetKeyRotationReminderHandler : IRequestHandler<SetKeyRotationReminderRequest, KeyRotationReminderResult>
  {
    private readonly IGlobalEngine _globalEngine;
    private readonly ISILGetMsg _I18N;
    private readonly IOrgEngine _orgEngine;
    private readonly IHandlerAccessChecker _accessChecker;

    /// <summary>
    /// Classifies error codes for SetError: 2020 as UserInput, 2072 as Hacking, 2850 as
    /// OferFailure, and both 2040 and 100 as OK. 2850 is the code this handler raises for a past
    /// date.
    /// </summary>
    private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
    {
      { 2020, ErrorType.UserInput },
      { 2072, ErrorType.Hacking },
      { 2850, ErrorType.OferFailure  },
      { 2040, ErrorType.OK },
      { 100,  ErrorType.OK  }
    };

    public SetKeyRotationReminderHandler(
      IGlobalEngine globalEngine,
      IOrgEngine orgEngine, 
      ISILGetMsg I18N,
      IHandlerAccessChecker accessChecker)
    {
      _globalEngine = globalEngine;
      _orgEngine = orgEngine;
      _I18N = I18N;
      _accessChecker = accessChecker;
    }

    public KeyRotationReminderResult Handle(SetKeyRotationReminderRequest request)
    {
      var result = new KeyRotationReminderResult();

      if (!_accessChecker.CheckFeatureIsEnabled(result, KeyRotationFeature.Name) ||
          !_accessChecker.CheckUserHasMinPermission(result, UserPermissionType.SysAdmin) ||
          _accessChecker.CheckIsSystemOrg(result, request.OrgId, true) ||
          !_accessChecker.CheckAllowedFileSystemConfig(result, new[] { FileSystemConfigTypes.Vfs }))
        return result;

      // Compared against local DateTime.Now, so a reminder for 09:00 today sent at 10:00 is
      // rejected, while one for 11:00 passes; the engine is not called for rejected dates.
      if (request.ReminderDate < DateTime.Now)
      {
        result.SetError(2850, _I18N.GetMsg(30320), _errorCodeMap);
        return result;
      }

      // The returned date goes straight into the result, so on failure the caller still sees
      // MinValue in ReminderDate alongside the error.
      result.ReminderDate = _orgEngine.InstSetKeyRotationReminder(request.OrgId, request.ReminderDate);

      // MinValue is the engine's only failure signal here, and ErrorCode and ErrorDescription must
      // be read right after the call.
      if (result.ReminderDate == DateTime.MinValue)
      {
        result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
      }

      return result;
    }
  }
}
