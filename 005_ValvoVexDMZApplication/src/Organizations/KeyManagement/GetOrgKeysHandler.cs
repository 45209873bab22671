/*
 * Returns one page of an organisation's keys as DTOs. After the shared key-rotation gates, the
 * request's page size is clamped and paging is checked. The key provider then lists the keys and
 * fills an OutCollectionInfo, which is used afterwards to validate the page size and to report the
 * actual paging and sort fields on the result. Key entities are converted to OrgKeyDto through
 * AutoMapper's static mapper.
 */
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Organizations;
using ValvoVex.DMZ.Application.Contracts.Request;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result.Features;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.Crosscutting.Features;
using ValvoVex.DMZ.Cryptography.Contracts;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Organizations.KeyManagement
{
    public class GetOrgKeysHandler : IRequestHandler<GetOrgKeysRequest, GetOrgKeysResult>
    {
        private readonly IOrgKeyProvider _orgKeyProvider;
        private readonly ISILGetMsg _i18N;
        private readonly IHandlerAccessChecker _accessChecker;
        /// <summary>
        /// An ArgumentException from the key provider is reported as OrgIdInvalid, which this map
        /// turns into NotFound.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            {ErrorCodes.GeneralPurpose.OrgIdInvalid, ErrorType.NotFound},
        };

        public GetOrgKeysHandler(IOrgKeyProvider orgKeyProvider, ISILGetMsg i18N, IHandlerAccessChecker accessChecker)
        {
            _orgKeyProvider = orgKeyProvider;
            _i18N = i18N;
            _accessChecker = accessChecker;
        }

        public GetOrgKeysResult Handle(GetOrgKeysRequest request)
        {
            var result = new GetOrgKeysResult();
            if (!_accessChecker.CheckFeatureIsEnabled(result, KeyRotationFeature.Name)) return result;
            if (!_accessChecker.CheckUserHasMinPermission(result, UserPermissionType.OrgAdmin)) return result;
            if (_accessChecker.CheckIsSystemOrg(result, request.OrgId, true)) return result;
            if (!_accessChecker.CheckAllowedFileSystemConfig(result, new[] { FileSystemConfigTypes.UserSpecific })) return result;

            // ListOrgKeys fills this object, and IsPageSizeValid, SetActualPaging and
            // SetActualSortedFields read it afterwards, so the same instance must reach the
            // provider.
            var outInfo = new OutCollectionInfo();

            // Runs before the paging check, so that check sees the request after clamping.
            request.ClampPageSize();
            if (!request.IsPagingValid(result)) return result;
            try
            {
                // This static call needs an OrgKey to OrgKeyDto mapping configured in AutoMapper.
                result.OrgKeys = AutoMapper.Mapper.Map<IEnumerable<OrgKey>, IEnumerable<OrgKeyDto>>(_orgKeyProvider.ListOrgKeys(request.OrgId, outInfo, request.Page, request.PerPage, request.SortField, request.IsSortAscending()));
            }
            catch (System.ArgumentException)
            {
                // The method does not return after this error; it still runs the page-size check
                // and sets paging fields from whatever outInfo holds.
                result.SetError(ErrorCodes.GeneralPurpose.OrgIdInvalid, _i18N.GetMsg(Messages.GeneralPurpose.OrgIdInvalid), _errorCodeMap);
            }

            if (!request.IsPageSizeValid(outInfo, result)) return result;

            result.SetActualPaging(outInfo);
            result.SetActualSortedFields(outInfo);

            return result;
        }
    }
}
