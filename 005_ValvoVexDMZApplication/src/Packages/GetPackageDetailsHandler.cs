/*
 * Returns the details of one package, either for a signed-in user or for a guest whose package
 * access code is in session. Non-guests get the package from the message engine by id, mailbox and
 * action. Guests go through GetGuestMsgInfo, which reads the access code from session. Both paths
 * yield null on failure, and then the global engine's error code is mapped to Forbidden or
 * NotFound. With the classification feature off, the classification type is cleared before mapping
 * to the DTO.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Packages;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core.Session;
using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.DMZ.Crosscutting.Features;

namespace ValvoVex.DMZ.Application.Packages
{
    public class GetPackageDetailsHandler : BaseCheckPermissionHandler,
        IRequestHandler<PackageActionRequest, PackageDetailsResult>
    {
        private readonly IGlobalEngine _engine;
        private readonly ICurrentUser _currentUser;
        private readonly ISession _session;
        private readonly ISILGetMsg _silMsg;
        private readonly IMsgEngine _msgEngine;
        private readonly IFeatureDiscoveryService _featureDiscoveryService;

        /// <summary>
        /// Codes 2972 and 2020 map to Forbidden, and 2062 maps to NotFound.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodesToErrorTypes = new Dictionary<int, ErrorType>
        {
            { 2972, ErrorType.Forbidden },
            { 2020, ErrorType.Forbidden },
            { 2062, ErrorType.NotFound },
        };

        public GetPackageDetailsHandler(
            IMsgEngine msgEngine,
            IGlobalEngine engine,
            ICurrentUser currentUser,
            ISession session,
            ISILGetMsg silMsg,
            IFeatureDiscoveryService featureDiscoveryService)
            : base(silMsg)
        {
            _engine = engine;
            _currentUser = currentUser;
            _session = session;
            _silMsg = silMsg;
            _msgEngine = msgEngine;
            _featureDiscoveryService = featureDiscoveryService;
        }

        public PackageDetailsResult Handle(PackageActionRequest request)
        {
            var result = new PackageDetailsResult();
            if (!IsAllowedToUseEndpoint(result, () => !_currentUser.IsSysAdminOrHigher() && !_currentUser.IsSysAdminActingAsAnOrgAdmin()))
            {
                return result;
            }

            var pkg = (_currentUser.IsGuestUser()) ?
                GetGuestMsgInfo(request.Id) :
                _msgEngine.MsgGetMessageObj(request.Id, request.MailboxId, request.Action, true);
            // Null also covers the guest case with no access code. There, GetGuestMsgInfo has
            // already set code 2020 on this same engine, so the result ends up Forbidden.
            if (pkg == null)
            {
                result.SetError(
                    _engine.ErrorCode,
                    _engine.ErrorDescription,
                    _errorCodesToErrorTypes);
            }
            else
            {
                // The field is cleared on the engine object before mapping, so the mapped DTO
                // carries no classification when the feature is disabled.
                if (!_featureDiscoveryService.IsFeatureEnabled(PackageClassificationTypeFeature.Name))
                {
                    pkg.PackageClassificationType = null;
                }

                result.Package = AutoMapper.Mapper.Map<SILMsgInfo, PackageDto>(pkg);
            }

            return result;
        }

        private SILMsgInfo GetGuestMsgInfo(string msgId)
        {
            var packageAccessCode = _session.GetValue("MyPkgAccessCode");
            // A null or empty access code stops here. Error 2020 with the text of message 30175 is
            // recorded on the global engine, and null tells Handle to read it back.
            if (string.IsNullOrEmpty(packageAccessCode))
            {
                _engine.SetError(2020, _silMsg.GetMsg(30175));
                return null;
            }
            return _msgEngine.MsgGetMessageForGuest(packageAccessCode, true, msgId);
        }
    }
}
