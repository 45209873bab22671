/*
 * Resumes key rotation for an organization. It uses the same four access checks, in the same
 * order, as the pause handler. When they pass, the key-management service client's reply is
 * returned as the handler's result.
 */
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;
using ValvoVex.DMZ.Application.Contracts.KeyManagement.Service;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.Crosscutting.Features;

namespace ValvoVex.DMZ.Application.Organizations.KeyManagement
{
  public class ResumeKeyRotationHandler : IRequestHandler<ResumeKeyRotationRequest, KeyRotationStatusResult>
  {
    private readonly IKeyManagementServiceClient _keyManagementServiceClient;
    private readonly IHandlerAccessChecker _accessChecker;

    public ResumeKeyRotationHandler(
      IKeyManagementServiceClient keyManagementServiceClient,
      IHandlerAccessChecker accessChecker)
    {
      _keyManagementServiceClient = keyManagementServiceClient;
      _accessChecker = accessChecker;
    }

    public KeyRotationStatusResult Handle(ResumeKeyRotationRequest request)
    {
      var result = new KeyRotationStatusResult();

      // The first failing check writes its error into result and ends the handler.
      // CheckIsSystemOrg returning true means a system org, which is refused.
      if (!_accessChecker.CheckFeatureIsEnabled(result, KeyRotationFeature.Name) ||
          !_accessChecker.CheckUserHasMinPermission(result, UserPermissionType.SysAdmin) ||
          _accessChecker.CheckIsSystemOrg(result, request.OrgId, true) ||
          !_accessChecker.CheckAllowedFileSystemConfig(result, new[] { FileSystemConfigTypes.Vfs }))
        return result;

      // The service result replaces the local one, so any state the checks left in result is not
      // carried over on success.
      return _keyManagementServiceClient.ResumeRotation(request);
    }
  }
}
