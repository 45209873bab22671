/*
 * Returns the key-rotation reminder date for an organisation once the shared key-rotation gates
 * pass: feature enabled, caller at least OrgAdmin, organisation not the system org, and the
 * UserSpecific file-system configuration. The date comes from the org engine and is written onto a
 * new result. When a gate stops the request, ReminderDate is left unset.
 */
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;
using ValvoVex.DMZ.Application.Contracts.KeyManagement.Service;
using ValvoVex.DMZ.Application.Contracts.Organizations;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result.Features;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Crosscutting.Features;

namespace ValvoVex.DMZ.Application.Organizations.KeyManagement
{
    public class GetKeyRotationReminderHandler : IRequestHandler<OrgRequest, KeyRotationReminderResult>
    {
        private readonly IGlobalEngine _globalEngine;
        private readonly IOrgEngine _orgEngine;
        private readonly IHandlerAccessChecker _accessChecker;

        public GetKeyRotationReminderHandler(IGlobalEngine globalEngine, IOrgEngine orgEngine, IHandlerAccessChecker accessChecker)
        {
            _globalEngine = globalEngine;
            _orgEngine = orgEngine;
            _accessChecker = accessChecker;
        }

        public KeyRotationReminderResult Handle(OrgRequest request)
        {
            var result = new KeyRotationReminderResult();
            if (!_accessChecker.CheckFeatureIsEnabled(result, KeyRotationFeature.Name)) return result;
            if (!_accessChecker.CheckUserHasMinPermission(result, UserPermissionType.OrgAdmin)) return result;
            // Returns early when the check reports the system org, which is why this call is not
            // negated.
            if (_accessChecker.CheckIsSystemOrg(result, request.OrgId, true)) return result;
            if (!_accessChecker.CheckAllowedFileSystemConfig(result, new[] { FileSystemConfigTypes.UserSpecific })) return result;

            // Whatever the org engine returns for this OrgId is copied as is, with no further
            // check of the date here.
            result.ReminderDate = _orgEngine.InstGetKeyRotationReminder(request.OrgId);

            return result;
        }
    }
}
