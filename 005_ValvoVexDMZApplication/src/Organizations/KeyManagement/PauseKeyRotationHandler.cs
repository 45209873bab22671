/*
 * Pauses key rotation for an organization. It first applies four access checks to the request. If
 * all of them pass, the key-management service client's reply is returned unchanged.
 */
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;
using ValvoVex.DMZ.Application.Contracts.KeyManagement.Service;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.Crosscutting.Features;

namespace ValvoVex.DMZ.Application.Organizations.KeyManagement
{
  public class PauseKeyRotationHandler : IRequestHandler<PauseKeyRotationRequest, KeyRotationStatusResult>
  {
    private readonly IKeyManagementServiceClient _keyManagementServiceClient;
    private readonly IHandlerAccessChecker _accessChecker;

    public PauseKeyRotationHandler(
      IKeyManagementServiceClient keyManagementServiceClient,
      IHandlerAccessChecker accessChecker)
    {
      _keyManagementServiceClient = keyManagementServiceClient;
      _accessChecker = accessChecker;
    }

    public KeyRotationStatusResult Handle(PauseKeyRotationRequest request)
    {
      var result = new KeyRotationStatusResult();

      // The checks short-circuit from left to right, and the first failing one writes its error
      // into result: feature enabled, SysAdmin permission, not a system org, VFS file system.
      // CheckIsSystemOrg is not negated, so true means the org is a system org and the request is
      // rejected.
      if (!_accessChecker.CheckFeatureIsEnabled(result, KeyRotationFeature.Name) ||
          !_accessChecker.CheckUserHasMinPermission(result, UserPermissionType.SysAdmin) ||
          _accessChecker.CheckIsSystemOrg(result, request.OrgId, true) ||
          !_accessChecker.CheckAllowedFileSystemConfig(result, new[] { FileSystemConfigTypes.Vfs }))
        return result;

      // The locally built result is used only to carry a check error; on success it is replaced by
      // the service's own result.
      return _keyManagementServiceClient.PauseRotation(request);
    }
  }
}
