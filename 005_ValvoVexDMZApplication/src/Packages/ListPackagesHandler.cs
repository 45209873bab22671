/*
 * Lists packages as a paged, sortable collection. After the permission check, the page size is
 * clamped, then paging and the sort field are validated, and each failure returns early. Signed-in
 * users get a page from the message engine, which fills the paging info by ref. Guests get the
 * single package tied to the access code in session. Classification is cleared when that feature
 * is off, the list is mapped to DTOs, and the page size is checked before the actual paging and
 * sort fields are copied into the result.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Packages;
using ValvoVex.DMZ.Application.Contracts.Request;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core.Session;
using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.DMZ.Crosscutting.Features;

namespace ValvoVex.DMZ.Application.Packages
{
    public class ListPackagesHandler : BaseCheckPermissionHandler,
        IRequestHandler<PackageListRequest, PackageListResult>
    {
        /// <summary>
        /// This is the same session key the package details handler reads for guests.
        /// </summary>
        private const string MY_PKG_ACCESS_CODE_SESSION_KEY = "MyPkgAccessCode";
        private readonly IMsgEngine _msgEngine;
        private readonly IGlobalEngine _engine;
        private readonly ICurrentUser _currentUser;
        private readonly ISession _session;
        private readonly ISILGetMsg _silMsg;
        private readonly IFeatureDiscoveryService _featureDiscoveryService;

        private readonly Dictionary<int, ErrorType> _errorCodesToErrorTypes = new Dictionary<int, ErrorType>
        {
            { 2972, ErrorType.Forbidden },
            { 2020, ErrorType.Forbidden },
            { 2062, ErrorType.NotFound },
        };

        /// <summary>
        /// SendStamp is the only entry, and this list is what IsSortFieldValid receives.
        /// </summary>
        private readonly List<string> _validSortFields = new List<string>
        {
            "SendStamp",
        };

        public ListPackagesHandler(
            IMsgEngine msgEngine,
            IGlobalEngine engine,
            ICurrentUser currentUser,
            ISession session,
            ISILGetMsg silMsg,
            IFeatureDiscoveryService featureDiscoveryService)
            : base(silMsg)
        {
            _msgEngine = msgEngine;
            _engine = engine;
            _currentUser = currentUser;
            _session = session;
            _silMsg = silMsg;
            _featureDiscoveryService = featureDiscoveryService;
        }

        public PackageListResult Handle(PackageListRequest request)
        {
            var result = new PackageListResult();
            if (!IsAllowedToUseEndpoint(result, () => !_currentUser.IsSysAdminOrHigher() && !_currentUser.IsSysAdminActingAsAnOrgAdmin()))
            {
                return result;
            }

            // Clamping comes before validation, so IsPagingValid sees the clamped page size.
            request.ClampPageSize();
            if (!request.IsPagingValid(result))
            {
                return result;
            }

            if (!request.IsSortFieldValid(result, _validSortFields))
            {
                return result;
            }

            // For guests, outPage stays as newly constructed because only the non-guest engine
            // call fills it. The paging steps at the end then run on that default.
            var outPage = new OutCollectionInfo();
            var pkgInfos = new List<SILMsgInfo>();
            if (!_currentUser.IsGuestUser())
            {
                pkgInfos.AddRange(_msgEngine.MsgGetMessagesInfo(
                    request.MailboxId,
                    ref outPage,
                    request.SortField,
                    request.IsSortAscending(),
                    request.Page,
                    request.PerPage,
                    request.NewOnly,
                    request.SentTo,
                    request.ReceivedFrom));
            }
            else
            {
                var pkg = GetGuestMsgInfo();
                if (pkg == null)
                {
                    result.SetError(
                        _engine.ErrorCode,
                        _engine.ErrorDescription,
                        _errorCodesToErrorTypes);
                    return result;
                }

                pkgInfos.Add(pkg);
            }

            if (!_featureDiscoveryService.IsFeatureEnabled(PackageClassificationTypeFeature.Name))
            {
                // This is applied to every item, so with the feature off no package's
                // classification reaches the DTOs.
                pkgInfos.ForEach(x => x.PackageClassificationType = null);
            }

            result.Packages = AutoMapper.Mapper.Map<List<SILMsgInfo>, List<PackageDto>>(pkgInfos);
            // This check runs after Packages is set, so an early return here still carries the
            // mapped packages.
            if (!request.IsPageSizeValid(
                outPage,
                result))
            {
                return result;
            }
            result.SetActualPaging(outPage);
            result.SetActualSortedFields(outPage);
            return result;
        }

        private SILMsgInfo GetGuestMsgInfo()
        {
            var packageAccessCode = _session.GetValue(MY_PKG_ACCESS_CODE_SESSION_KEY);
            if (string.IsNullOrEmpty(packageAccessCode))
            {
                // On the guest path with no access code, code 2020 is recorded so Handle maps it
                // to Forbidden. Below, the message id argument is an empty string, whereas the
                // details handler passes the requested id.
                _engine.SetError(2020, _silMsg.GetMsg(30175));
                return null;
            }
            return _msgEngine.MsgGetMessageForGuest(packageAccessCode, true, string.Empty);
        }
    }
}
