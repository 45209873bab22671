/*
 * Builds what a sender must supply for a package: whether classification is required, the ordered
 * classification types, and the default and maximum package expiration hours for the current
 * user's InstID. Access is checked through the injected access checker instead of the shared base
 * class. Every value comes from the org engine.
 */
using System.Linq;
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Packages;
using ValvoVex.DMZ.Application.Contracts.Packages.Requirements;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Crosscutting.Features;

namespace ValvoVex.DMZ.Application.Packages
{
    public class GetPackageRequirementsHandler : IRequestHandler<PackageRequirementsRequest, PackageRequirementsResult>
    {
        private readonly IHandlerAccessChecker _handlerAccessChecker;
        private readonly ICurrentUser _currentUser;
        private readonly IOrgEngine _orgEngine;

        public GetPackageRequirementsHandler(IHandlerAccessChecker handlerAccessChecker, ICurrentUser currentUser, IOrgEngine orgEngine)
        {
            _handlerAccessChecker = handlerAccessChecker;
            _currentUser = currentUser;
            _orgEngine = orgEngine;
        }

        public PackageRequirementsResult Handle(PackageRequirementsRequest request)
        {
            var result = new PackageRequirementsResult();

            // Require access to this endpoint via entitlement
            if (!_handlerAccessChecker.CheckFeatureIsEnabled(result, PackageClassificationTypeFeature.Name)
                || !_handlerAccessChecker.CheckUserHasMaxPermission(result, UserPermissionType.CanSend, false))
            {
                return result;
            }

            var isClassificationFieldRequired = _orgEngine.IsClassificationFieldRequired(_currentUser.InstID);
            // OrderBy sorts ascending by OrderIndex and is stable, so types that share an index
            // keep the engine's order.
            var classificationTypes = _orgEngine.GetClassificationTypes()
                .OrderBy(item => item.OrderIndex)
                .ToList();
            // The settings may be null, and then both hour fields below fall back to -1. For
            // example, settings of 24 and 72 give 24 and 72, while null gives -1 and -1.
            var packageAgingExpirationSettings =
                _orgEngine
                    .InstGetAHTAgingExpiration(_currentUser.InstID, true);
            result.PackageRequirements = new PackageRequirementsDto
            {
                ClassificationTypeRequirements =
                    new ClassificationTypeRequirementsDto
                    {
                        IsClassificationFieldRequired = isClassificationFieldRequired,
                        ClassificationTypes = classificationTypes,
                    },
                DefaultUserPackageExpirationHours = packageAgingExpirationSettings?.DefaultUserPackageExpirationHours ?? -1,
                MaxUserPackageExpirationHours = packageAgingExpirationSettings?.MaxUserPackageExpirationHours ?? -1,
            };

            return result;
        }
    }
}
