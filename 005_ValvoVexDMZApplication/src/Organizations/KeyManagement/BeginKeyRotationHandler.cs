/*
 * Validates and starts an organisation key rotation. After the shared gates (feature, OrgAdmin,
 * not the system org, UserSpecific file system), the schedule is normalised. The passphrase and
 * schedule are then checked in a fixed order, stopping at the first failure. Only when all checks
 * pass is the request forwarded to the key-management service client, whose result is returned.
 * Failures are recorded through SetError with this handler's code-to-ErrorType map.
 */
using System.Collections.Generic;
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
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Crosscutting.Features;
using ValvoVex.DMZ.Cryptography.Contracts;

namespace ValvoVex.DMZ.Application.Organizations.KeyManagement
{
    public class BeginKeyRotationHandler : IRequestHandler<BeginKeyRotationRequest, KeyRotationStatusResult>
    {
        private readonly SILUtility _utility;
        private readonly IOrgKeyProvider _orgKeyProvider;
        private readonly IKeyManagementServiceClient _keyManagementServiceClient;
        private readonly ISILGetMsg _I18N;
        private readonly IHandlerAccessChecker _accessChecker;
        /// <summary>
        /// Both error codes this handler raises map to BadRequest. The passphrase-in-use case
        /// reuses the StrongPassphraseRequired code, so it falls under the same entry.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            {ErrorCodes.BeginKeyRotation.StrongPassphraseRequired, ErrorType.BadRequest},
            {ErrorCodes.KeyRotationSchedule.InvalidSchedule, ErrorType.BadRequest},
        };

        public BeginKeyRotationHandler(SILUtility utility,
            IOrgKeyProvider orgKeyProvider,
            IKeyManagementServiceClient keyManagementServiceClient,
            ISILGetMsg I18N,
            IHandlerAccessChecker accessChecker)
        {
            _utility = utility;
            _orgKeyProvider = orgKeyProvider;
            _keyManagementServiceClient = keyManagementServiceClient;
            _I18N = I18N;
            _accessChecker = accessChecker;
        }

        public KeyRotationStatusResult Handle(BeginKeyRotationRequest request)
        {
            var result = new KeyRotationStatusResult();
            if (!_accessChecker.CheckFeatureIsEnabled(result, KeyRotationFeature.Name)) return result;
            if (!_accessChecker.CheckUserHasMinPermission(result, UserPermissionType.OrgAdmin)) return result;
            if (_accessChecker.CheckIsSystemOrg(result, request.OrgId, true)) return result;
            if (!_accessChecker.CheckAllowedFileSystemConfig(result, new[] { FileSystemConfigTypes.UserSpecific })) return result;

            // This call comes before any null test because the extension itself returns on a null
            // schedule. For a non-null schedule it creates a missing Days dictionary and drops
            // null day entries, so IsValid never dereferences a null day.
            request.Schedule.Normalize();

            if (!_utility.IsStrongPassphrase(request.Passphrase))
            {
                result.SetError(ErrorCodes.BeginKeyRotation.StrongPassphraseRequired, _I18N.GetMsg(Messages.BeginKeyRotation.StrongPassphraseRequired), _errorCodeMap);
            }
            else if (!_orgKeyProvider.PassphraseResultsInValidKey(request.Passphrase))
            {
                // Reached only for a strong passphrase. When the key provider says it would not
                // give a valid key, the message reports it as already in use, while the code stays
                // StrongPassphraseRequired.
                result.SetError(ErrorCodes.BeginKeyRotation.StrongPassphraseRequired, _I18N.GetMsg(Messages.BeginKeyRotation.PassphraseAlreadyInUse), _errorCodeMap);
            }
            else if (request.Schedule != null && !request.Schedule.IsValid())
            {
                // A null schedule skips this check altogether, so a rotation can be requested
                // without a schedule; a non-null one must pass IsValid.
                result.SetError(ErrorCodes.KeyRotationSchedule.InvalidSchedule, _I18N.GetMsg(Messages.KeyRotationSchedule.InvalidSchedule), _errorCodeMap);
            }
            else
            {
                // Forwards the request, with its normalised schedule, and the service's result
                // replaces the local one.
                result = _keyManagementServiceClient.BeginRotation(request);
            }

            return result;
        }
    }
}
