/*
 * Sets an organization's key rotation schedule: the request passes a chain of access checks, then
 * its schedule is normalized and validated, and only a valid schedule is forwarded to the key
 * management service client, whose result is returned.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;
using ValvoVex.DMZ.Application.Contracts.KeyManagement.Service;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.Crosscutting.Features;

namespace ValvoVex.DMZ.Application.Organizations.KeyManagement
{
  public class SetRotationScheduleHandler : IRequestHandler<SetRotationScheduleRequest, KeyRotationStatusResult>
  {
    private readonly IKeyManagementServiceClient _keyManagementServiceClient;
    private readonly ISILGetMsg _I18N;
    private readonly IHandlerAccessChecker _accessChecker;

    /// <summary>
    /// Passed to SetError so that code 4400 resolves to ErrorType.OferFailure.
    /// </summary>
    private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
    {
      { 4400, ErrorType.OferFailure },
    };

  public SetRotationScheduleHandler(
      IKeyManagementServiceClient keyManagementServiceClient,
      ISILGetMsg I18N,
      IHandlerAccessChecker accessChecker)
  {
    _keyManagementServiceClient = keyManagementServiceClient;
    _I18N = I18N;
    _accessChecker = accessChecker;
  }

    public KeyRotationStatusResult Handle(SetRotationScheduleRequest request)
    {
      var result = new KeyRotationStatusResult();

      // Checks short-circuit, so the first one that fails stops the rest. CheckIsSystemOrg is not
      // negated: the handler returns when it reports true.
      if (!_accessChecker.CheckFeatureIsEnabled(result, KeyRotationFeature.Name) ||
          !_accessChecker.CheckUserHasMinPermission(result, UserPermissionType.SysAdmin) ||
          _accessChecker.CheckIsSystemOrg(result, request.OrgId, true) ||
          !_accessChecker.CheckAllowedFileSystemConfig(result, new[] { FileSystemConfigTypes.Vfs }))
        return result;

      // Normalize is skipped when Schedule is null, so a null Schedule also
      // produces error 4400.
      request.Schedule?.Normalize();
      // Normalize runs first so that IsValid judges the normalized schedule.
      if (request.Schedule == null || !request.Schedule.IsValid())
      {
        result.SetError(4400, _I18N.GetMsg(90524), _errorCodeMap);
      }
      else
      {
        // Replaces the local result with the service's result.
        result = _keyManagementServiceClient.SetRotationSchedule(request);
      }

      return result;
    }
  }
}
