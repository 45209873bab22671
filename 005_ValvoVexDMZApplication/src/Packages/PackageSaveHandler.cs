/*
 * Saves a new package as a draft or a template through the message engine, then returns the stored
 * message mapped to a PackageDto. After the permission check, the classification type is either
 * forced to 0 or validated, depending on a feature flag. The secure-body and delivery-receipt
 * flags are then resolved. For a temporary user they come from the user's defaults, and the
 * request's limits are clamped in place. Null recipient lists become empty so they can be
 * comma-joined. A returned id of "0" means failure, and the error is then read from the global
 * engine.
 */
using System;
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
    /// Create and save a package as a draft or template.
    /// </summary>
    public class PackageSaveHandler : BaseCheckPermissionHandler, IRequestHandler<PackageSaveRequest, PackageDetailsResult>
    {
        private readonly IGlobalEngine _globalEngine;
        private readonly IMsgEngine _msgEngine;
        private readonly SILGlobals _siGlobs;
        private readonly IOrgEngine _orgEngine;
        private readonly ISILGetMsg _silMsg;
        private readonly IFeatureDiscoveryService _featureDiscoveryService;
        private readonly ICurrentUser _currentUser;

        /// <summary>
        /// Used by SetError to turn engine error codes into result error types. Code 4400 is also
        /// the code this handler sets itself when the classification check fails.
        /// </summary>
        private static readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            { 2020, ErrorType.Access },
            { 2068, ErrorType.Access },
            { 3450, ErrorType.FileNotFound },
            { 4405, ErrorType.BadAttachmentError },
            { 4400, ErrorType.ValidationError }
        };

        public PackageSaveHandler(IMsgEngine msgEngine, IGlobalEngine globalEngine, SILGlobals globals,
            IOrgEngine orgEngine, ISILGetMsg silMsg, IFeatureDiscoveryService featureDiscoveryService, ICurrentUser currentUser) : base(silMsg)
        {
            _msgEngine = msgEngine;
            _globalEngine = globalEngine;
            _siGlobs = globals;
            _orgEngine = orgEngine;
            _silMsg = silMsg;
            _featureDiscoveryService = featureDiscoveryService;
            _currentUser = currentUser;
        }

        public PackageDetailsResult Handle(PackageSaveRequest request)
        {
            var result = new PackageDetailsResult();

            // The lambda is true for a user who is neither a sysadmin-or-higher nor a sysadmin
            // acting as an org admin. When the base check returns false, the result is returned
            // unchanged from here.
            if (!IsAllowedToUseEndpoint(result, () => !_currentUser.IsSysAdminOrHigher() && !_currentUser.IsSysAdminActingAsAnOrgAdmin()))
            {
                return result;
            }

            // With the feature off, any classification the caller sent is dropped, so the save
            // calls always receive 0.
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

            bool isSecure;
            bool deliveryReceipts;

            // A temporary user's secure-note and delivery-receipt settings come only from the
            // user's defaults, and any values in the request are ignored.
            if (((SILUser)_siGlobs.objUser).IsTempUser())
            {
                isSecure = SILUtility.IntToBool(((SILUser)_siGlobs.objUser).DefaultSecureNote);
                deliveryReceipts = SILUtility.IntToBool(((SILUser)_siGlobs.objUser).DefaultMsgDelivRcpt);
                // Mutates the request, so both save calls below see the forced NoReply value and
                // the clamped limits.
                ResetValuesForTempUser(ref request);
            }
            else
            {
                isSecure = GetIsSecureBody(request);
                deliveryReceipts = GetDeliveryRecipient(request);
            }

            var body = new CleanedMessage(request.Body, true);
            // string.Join throws on a null collection. Replacing null lists with empty ones makes
            // each joins to an empty string instead, for example RecipToList ["a","b"] becomes
            // "a,b" and null becomes "".
            request.Recipients ??= new List<Recipient>();
            request.RecipToList ??= new List<string>();
            request.RecipCCList ??= new List<string>();
            request.RecipBCCList ??= new List<string>();

            string msgId;
            switch (request.Type)
            {
                // The draft call takes ParentId and puts ComposerType before the delivery-receipt
                // flag. The template call has no ParentId and passes ComposerType near the end.
                // Argument positions are not interchangeable between the two.
                case PackageType.Draft:
                    msgId = _msgEngine.MsgSaveAsDraft(request.Subject, string.Join(",", request.Recipients),
                        string.Join(",", request.RecipToList), string.Join(",", request.RecipCCList),
                        string.Join(",", request.RecipBCCList), request.ParentId, body, request.GetAttachmentsString(),
                        ((int)request.NoReply).ToString(), request.ComposerType.ToString(), SILUtility.BoolToStr(deliveryReceipts),
                        request.MaxAttachDownloads.ToString(),
                        request.ExpirationHours.ToString(), request.DerivativeId, SILUtility.BoolToStr(isSecure), "",
                        request.PackageClassificationTypeId.GetValueOrDefault());
                    break;
                case PackageType.Template:
                    msgId = _msgEngine.MsgSaveAsTemplate(request.Subject, string.Join(",", request.Recipients),
                        string.Join(",", request.RecipToList), string.Join(",", request.RecipCCList),
                        string.Join(",", request.RecipBCCList), body, request.GetAttachmentsString(),
                        ((int)request.NoReply).ToString(), SILUtility.BoolToStr(deliveryReceipts), request.MaxAttachDownloads.ToString(),
                        request.ExpirationHours.ToString(), request.DerivativeId, SILUtility.BoolToStr(isSecure), "",
                        request.ComposerType.ToString(), request.PackageClassificationTypeId.GetValueOrDefault());
                    break;
                default:
                    // Any package type other than Draft or Template throws, and no error is set on
                    // the result.
                    throw new NotSupportedException("Only draft or template allowed");
            }

            // Both engine save calls report failure with the id "0". The error code and
            // description are then taken from the global engine's last error.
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
        /// Forces replies and forwards on, and caps ExpirationHours and MaxAttachDownloads at the
        /// user's custom maximums. For example, 200 hours with a maximum of 72 becomes 72. Values
        /// already under a cap are kept.
        /// </summary>
        private void ResetValuesForTempUser(ref PackageSaveRequest message)
        {
            message.NoReply = NoReplyEnum.EnableRepliesAndForwards;
            message.ExpirationHours = message.ExpirationHours > ((SILUser)_siGlobs.objUser).MaxCustomMsgExpiration
                ? ((SILUser)_siGlobs.objUser).MaxCustomMsgExpiration
                : message.ExpirationHours;
            message.MaxAttachDownloads = message.MaxAttachDownloads > ((SILUser)_siGlobs.objUser).MaxCustomDownloadLimit
                ? ((SILUser)_siGlobs.objUser).MaxCustomDownloadLimit
                : message.MaxAttachDownloads;
        }

        /// <summary>
        /// Uses the request's DeliveryReceipts when it was supplied. Otherwise it falls back to the
        /// user's DefaultMsgDelivRcpt converted with IntToBool.
        /// </summary>
        private bool GetDeliveryRecipient(PackageSaveRequest message)
        {
            bool deliveryReceipts;
            if (message.DeliveryReceipts.HasValue)
            {
                deliveryReceipts = message.DeliveryReceipts ?? true;
            }
            else
            {
                deliveryReceipts = SILUtility.IntToBool(((SILUser)_siGlobs.objUser).DefaultMsgDelivRcpt);
            }

            return deliveryReceipts;
        }

        /// <summary>
        /// Uses the request's IsSecureBody when it was supplied. Otherwise it falls back to the
        /// user's DefaultSecureNote converted with IntToBool.
        /// </summary>
        private bool GetIsSecureBody(PackageSaveRequest message)
        {
            bool isSecure;
            if (message.IsSecureBody.HasValue)
            {
                isSecure = message.IsSecureBody ?? true;
            }
            else
            {
                isSecure = SILUtility.IntToBool(((SILUser)_siGlobs.objUser).DefaultSecureNote);
            }

            return isSecure;
        }

        /// <summary>
        /// Only a classification id that was actually supplied is checked against the org engine. A
        /// null id passes and is later sent as 0. An unknown id sets error 4400 with message 20309
        /// and stops the save.
        /// </summary>
        private bool ValidatePackageClassificationType(PackageSaveRequest package, PackageDetailsResult result)
        {
            var packageClassificationTypeId = package.PackageClassificationTypeId.GetValueOrDefault();
            if (package.PackageClassificationTypeId.HasValue && !_orgEngine.IsClassificationTypeIdExists(packageClassificationTypeId))
            {
                result.SetError(4400, _silMsg.GetMsg(20309), _errorCodeMap);
                return false;
            }

            return true;
        }
    }
}
