/*
 * Clears the key rotation estimate for an organization. It runs the same four access checks as the
 * pause and resume handlers. When they pass, only the Error of the key-management service reply is
 * copied onto a HasErrorResult.
 */
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;
using ValvoVex.DMZ.Application.Contracts.KeyManagement.Service;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.Crosscutting.Features;

namespace ValvoVex.DMZ.Application.Organizations.KeyManagement
{
  public class RemoveKeyRotationEstimateHandler : IRequestHandler<RemoveKeyRotationEstimateRequest, HasErrorResult>
  {
    private readonly IKeyManagementServiceClient _keyManagementServiceClient;
    private readonly IHandlerAccessChecker _accessChecker;

    public RemoveKeyRotationEstimateHandler(
      IKeyManagementServiceClient keyManagementServiceClient,
      IHandlerAccessChecker accessChecker)
    {
      _keyManagementServiceClient = keyManagementServiceClient;
      _accessChecker = accessChecker;
    }

    public HasErrorResult Handle(RemoveKeyRotationEstimateRequest request)
    {
      var result = new HasErrorResult();

      // Evaluated left to right with short-circuit. The first failing check stores its error in
      // result and stops the handler. A true from CheckIsSystemOrg rejects the request.
      if (!_accessChecker.CheckFeatureIsEnabled(result, KeyRotationFeature.Name) ||
          !_accessChecker.CheckUserHasMinPermission(result, UserPermissionType.SysAdmin) ||
          _accessChecker.CheckIsSystemOrg(result, request.OrgId, true) ||
          !_accessChecker.CheckAllowedFileSystemConfig(result, new[] { FileSystemConfigTypes.Vfs }))
        return result;

      // Any other data in the service reply is dropped; the caller sees only whether an error came
      // back.
      result.Error = _keyManagementServiceClient.ClearEstimate(request).Error;
      return result;
    }
  }
}
