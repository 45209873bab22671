/*
 * Posts a package to its recipients through the message engine and returns the posted message
 * mapped to a PackageDto. It follows the same flow as saving: permission check, then the
 * classification feature flag and validation, then the engine call. It differs in two ways: only
 * the Recipients list is joined, and the delivery-receipt and secure-body values go to the engine
 * exactly as they appear in the request. A returned id of "0" marks failure, and the global
 * engine's last error is copied into the result.
 */
using System.Collections.Generic;
using AutoMapper;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Packages;
using ValvoVex.DMZ.Application.Contracts.Packages.Recipient;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.ClassLib.Dto;
using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.DMZ.Crosscutting.Features;

namespace ValvoVex.DMZ.Application.Packages
{
    /// <summary>
    /// Send a package.
    /// </summary>
    public class PackageSendHandler : BaseCheckPermissionHandler, IRequestHandler<PackageSendRequest, PackageDetailsResult>
    {
        private readonly IMsgEngine _msgEngine;
        private readonly IGlobalEngine _globalEngine;
        private readonly IOrgEngine _orgEngine;
        private readonly ICurrentUser _currentUser;
        private readonly ISILGetMsg _silMsg;
        private readonly IFeatureDiscoveryService _featureDiscoveryService;

        private static readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            { 2020, ErrorType.Access },
            { 2068, ErrorType.Access },
            { 3450, ErrorType.FileNotFound },
            { 4405, ErrorType.BadAttachmentError },
            { 4400, ErrorType.ValidationError }
        };

        public PackageSendHandler(IMsgEngine msgEngine, IGlobalEngine globalEngine, IOrgEngine orgEngine, ICurrentUser currentUser,
            ISILGetMsg silMsg, IFeatureDiscoveryService featureDiscoveryService) : base(silMsg)
        {
            _msgEngine = msgEngine;
            _globalEngine = globalEngine;
            _orgEngine = orgEngine;
            _currentUser = currentUser;
            _silMsg = silMsg;
            _featureDiscoveryService = featureDiscoveryService;
        }

        public PackageDetailsResult Handle(PackageSendRequest request)
        {
            var result = new PackageDetailsResult();

            // The lambda is true for a user who is neither a sysadmin-or-higher nor a sysadmin
            // acting as an org admin. When the base check returns false, the result is returned
            // before anything is posted.
            if (!IsAllowedToUseEndpoint(result, () => !_currentUser.IsSysAdminOrHigher() && !_currentUser.IsSysAdminActingAsAnOrgAdmin()))
            {
                return result;
            }

            // With the feature off, the classification is forced to 0 and no validation runs.
            if (!_featureDiscoveryService.IsFeatureEnabled(PackageClassificationTypeFeature.Name))
            {
                request.PackageClassificationTypeId = 0; //0 unknown classification type
            }
            else
            {
                if (!ValidatePackageClassificationType(request, result))
                {
                    return result;
                }
            }

            // A null list becomes empty so string.Join yields "" rather than throwing.
            request.Recipients ??= new List<Recipient>();
            var recipients = string.Join(",", request.Recipients);
            var body = new CleanedMessage(request.Body, true);
            var msgId = _msgEngine.MsgPost(request.Subject, recipients, request.ParentId, body,
                        request.GetAttachmentsString(), (int)request.NoReply, request.ComposerType.ToString(), request.DeliveryReceipts,
                        request.MaxAttachDownloads, request.ExpirationHours, request.DerivativeId, request.IsSecureBody, request.PackageClassificationTypeId.GetValueOrDefault());

            // MsgPost signals failure with the id "0".
            if (msgId == "0")
            {
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
            }
            else
            {
                result.Package = Mapper.Map<SILMsgInfo, PackageDto>(_msgEngine.MsgGetMessageObj(msgId));
            }
            
            return result;
        }

        /// <summary>
        /// Fails when the organisation of the current user (by InstID) requires a classification
        /// and the id does not exist, or when an id was supplied and does not exist. A null id is
        /// checked as 0. So if the field is required and the id is null, the check passes only if
        /// type 0 exists. Both engine lookups run on every call.
        /// </summary>
        private bool ValidatePackageClassificationType(PackageSendRequest package, PackageDetailsResult result)
        {
            var packageClassificationTypeId = package.PackageClassificationTypeId.GetValueOrDefault();
            var isClassificationFieldRequired = _orgEngine.IsClassificationFieldRequired(_currentUser.InstID);
            var isClassificationExists = _orgEngine.IsClassificationTypeIdExists(packageClassificationTypeId);
            if ((isClassificationFieldRequired && !isClassificationExists) ||
                (package.PackageClassificationTypeId.HasValue && !isClassificationExists))
            {
                result.SetError(4400, _silMsg.GetMsg(20309), _errorCodeMap);
                return false;
            }

            return true;
        }
    }
}
