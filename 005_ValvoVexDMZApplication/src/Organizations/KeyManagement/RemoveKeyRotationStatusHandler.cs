using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;
using ValvoVex.DMZ.Application.Contracts.KeyManagement.Service;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.Crosscutting.Features;

namespace ValvoVex.DMZ.Application.Organizations.KeyManagement
{
  /// <summary>
  /// Clears a paused or failed rotation status, indicating that the user is no longer aware of it
  /// and ensuring that they are no longer alerted of the status in the future.
  /// </summary>
  public class RemoveKeyRotationStatusHandler : IRequestHandler<RemoveKeyRotationStatusRequest, HasErrorResult>
  {
    private readonly IKeyManagementServiceClient _keyManagementServiceClient;
    private readonly IHandlerAccessChecker _accessChecker;

    public RemoveKeyRotationStatusHandler(
      IKeyManagementServiceClient keyManagementServiceClient,
      IHandlerAccessChecker accessChecker)
    {
      _keyManagementServiceClient = keyManagementServiceClient;
      _accessChecker = accessChecker;
    }

    public HasErrorResult Handle(RemoveKeyRotationStatusRequest request)
    {
      var result = new HasErrorResult();

      // Permission is checked before the feature flag here, so a non-admin sees the permission
      // error even when the feature is off.
      if (!_accessChecker.CheckUserHasMinPermission(result, UserPermissionType.SysAdmin) ||
          !_accessChecker.CheckFeatureIsEnabled(result, KeyRotationFeature.Name) ||
          _accessChecker.CheckIsSystemOrg(result, request.OrgId, true) ||
          !_accessChecker.CheckAllowedFileSystemConfig(result, new[] { FileSystemConfigTypes.Vfs }))
        return result;

      // Only the error is carried over; an empty error means the status was cleared.
      result.Error = _keyManagementServiceClient.ClearRotationStatus(request).Error;
      return result;
    }
  }
}
