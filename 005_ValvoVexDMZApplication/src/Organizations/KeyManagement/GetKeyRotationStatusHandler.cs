/*
 * Fetches the current key-rotation status for an organisation from the key-management service
 * client, after the same four gates as the other key-rotation handlers. The gates write into a
 * locally created result. If they all pass, that object is dropped and the service's result is
 * returned instead.
 */
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;
using ValvoVex.DMZ.Application.Contracts.KeyManagement.Service;
using ValvoVex.DMZ.Application.Contracts.Organizations;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result.Features;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.Crosscutting.Features;

namespace ValvoVex.DMZ.Application.Organizations.KeyManagement
{
    public class GetKeyRotationStatusHandler : IRequestHandler<GetKeyRotationStatusRequest, KeyRotationStatusResult>
    {
        private readonly IKeyManagementServiceClient _keyManagementServiceClient;
        private readonly IHandlerAccessChecker _accessChecker;

        public GetKeyRotationStatusHandler(IKeyManagementServiceClient keyManagementClientService, IHandlerAccessChecker accessChecker)
        {
            _keyManagementServiceClient = keyManagementClientService;
            _accessChecker = accessChecker;
        }

        public KeyRotationStatusResult Handle(GetKeyRotationStatusRequest request)
        {
            var result = new KeyRotationStatusResult();
            if (!_accessChecker.CheckFeatureIsEnabled(result, KeyRotationFeature.Name)) return result;
            if (!_accessChecker.CheckUserHasMinPermission(result, UserPermissionType.OrgAdmin)) return result;
            // Not negated: a true answer means the system org, which ends the request.
            if (_accessChecker.CheckIsSystemOrg(result, request.OrgId, true)) return result;
            if (!_accessChecker.CheckAllowedFileSystemConfig(result, new[] { FileSystemConfigTypes.UserSpecific })) return result;

            // The request is passed through whole, so the service sees the same OrgId the
            // system-org check just examined.
            result = _keyManagementServiceClient.GetStatus(request);

            return result;
        }
    }
}
