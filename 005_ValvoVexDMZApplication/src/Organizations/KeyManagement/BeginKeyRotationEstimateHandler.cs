/*
 * Starts a key-rotation estimate for an organisation after four gates shared with the other
 * key-rotation handlers: feature enabled, caller at least OrgAdmin, target not the system org, and
 * the UserSpecific file-system configuration. Each check is handed the fresh result, and that same
 * object is returned at once when a check stops the request. Otherwise the key-management service
 * client produces the result that is returned.
 */
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;
using ValvoVex.DMZ.Application.Contracts.KeyManagement.Service;
using ValvoVex.DMZ.Application.Contracts.Organizations;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result.Features;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.Crosscutting.Features;

namespace ValvoVex.DMZ.Application.Organizations.KeyManagement
{
    public class BeginKeyRotationEstimateHandler : IRequestHandler<BeginKeyRotationEstimateRequest, KeyRotationStatusResult>
    {
        private readonly IKeyManagementServiceClient _keyManagementServiceClient;
        private readonly IHandlerAccessChecker _accessChecker;

        public BeginKeyRotationEstimateHandler(IKeyManagementServiceClient keyManagementServiceClient, IHandlerAccessChecker accessChecker)
        {
            _keyManagementServiceClient = keyManagementServiceClient;
            _accessChecker = accessChecker;
        }

        public KeyRotationStatusResult Handle(BeginKeyRotationEstimateRequest request)
        {
            var result = new KeyRotationStatusResult();
            if (!_accessChecker.CheckFeatureIsEnabled(result, KeyRotationFeature.Name)) return result;
            if (!_accessChecker.CheckUserHasMinPermission(result, UserPermissionType.OrgAdmin)) return result;
            // Unlike its neighbours this check is not negated: it returns true when OrgId names
            // the system org, and that is the case that stops the request.
            if (_accessChecker.CheckIsSystemOrg(result, request.OrgId, true)) return result;
            if (!_accessChecker.CheckAllowedFileSystemConfig(result, new[] { FileSystemConfigTypes.UserSpecific })) return result;

            // The service's result replaces the local one entirely, so the object handed to the
            // checks is discarded on this path.
            result = _keyManagementServiceClient.BeginEstimate(request);

            return result;
        }
    }
}
