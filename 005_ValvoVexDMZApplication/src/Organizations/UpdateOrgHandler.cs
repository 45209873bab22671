/*
 * Updates an organisation's name, short name, notes and base URL. Only OrgAdmin permission is
 * checked, and then the request must name at least one field and a non-zero OrgId. The current
 * organisation info is loaded through the injected OrgInfoRequest handler, and the requested
 * fields are overlaid on it. All four values are then written back through the org engine in one
 * call. On success the merged info is returned; otherwise the global engine's error code and
 * description are reported.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Organizations;
using ValvoVex.DMZ.Application.Contracts.Paging;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Organizations
{
    public class UpdateOrgHandler : IRequestHandler<UpdateOrgRequest, OrgInfoResult>
    {
        private readonly IOrgEngine _orgEngine;
        private readonly IGlobalEngine _globalEngine;
        private readonly IRequestHandler<OrgInfoRequest, OrgInfoResult> _getOrgInfoHandler;
        private readonly ISILGetMsg _i18N;
        private readonly IHandlerAccessChecker _accessChecker;
        /// <summary>
        /// Translates error codes, including the engine's numeric ones, into the ErrorType that
        /// SetError records.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            {2684, ErrorType.Conflict},
            {2020, ErrorType.Validation},
            {ErrorCodes.GeneralPurpose.OrgIdInvalid, ErrorType.Validation},
            {2692, ErrorType.BadRequest},
            {2972, ErrorType.BadRequest},
            {ErrorCodes.UpdateOrg.PropertyToModifyNotDefined, ErrorType.UnprocessableEntity},
        };

        public UpdateOrgHandler(IOrgEngine orgEngine,
            IGlobalEngine globalEngine,
            IRequestHandler<OrgInfoRequest, OrgInfoResult> getOrgInfoHandler,
            ISILGetMsg i18N,
            IHandlerAccessChecker accessChecker)
        {
            _orgEngine = orgEngine;
            _globalEngine = globalEngine;
            _getOrgInfoHandler = getOrgInfoHandler;
            _i18N = i18N;
            _accessChecker = accessChecker;
        }

        public OrgInfoResult Handle(UpdateOrgRequest request)
        {
            var result = new OrgInfoResult();

            if (!_accessChecker.CheckUserHasMinPermission(result, UserPermissionType.OrgAdmin)) return result;

            if (request.HasFieldsToUpdate() == false)
            {
                result.SetError(ErrorCodes.UpdateOrg.PropertyToModifyNotDefined, _i18N.GetMsg(Messages.UpdateOrg.PropertyToModifyNotDefined), _errorCodeMap);
                return result;
            }

            if (request.OrgId == 0)
            {
                // Only zero is rejected here; any other id goes on to the info lookup below, whose
                // error is returned if it fails.
                result.SetError(ErrorCodes.GeneralPurpose.OrgIdInvalid, _i18N.GetMsg(Messages.GeneralPurpose.OrgIdInvalid, request.OrgId.ToString()), _errorCodeMap);
                return result;
            }

            // Loading the current values first lets untouched fields be written back unchanged,
            // since InstChangeInfo takes all four fields at once.
            var neededDataResult = _getOrgInfoHandler.Handle(new OrgInfoRequest(request.OrgId, true));

            OrgInfoDto orgInfo;
            if (neededDataResult.IsSuccessful)
            {
                orgInfo = neededDataResult.OrgInfo;
            }
            else
            {
                // The lookup's error object is passed through as is, without this handler's code
                // map.
                result.Error = neededDataResult.Error;
                return result;
            }

            // Fields for which the request's Should check is false keep the values just loaded.
            if (request.ShouldRename()) orgInfo.Name = request.Name;
            if (request.ShouldChangeShortName()) orgInfo.ShortName = request.ShortName;
            if (request.ShouldChangeNotes()) orgInfo.Notes = request.Notes;
            if (request.ShouldChangeBaseUrl()) orgInfo.BaseURL = request.BaseUrl;

            // A false return is followed directly by reading the global engine's ErrorCode and
            // ErrorDescription for the error reported on the result.
            var orgInfoChanged = _orgEngine.InstChangeInfo(request.OrgId, orgInfo.Name, orgInfo.ShortName, orgInfo.BaseURL, orgInfo.Notes);

            if (orgInfoChanged)
                result.OrgInfo = orgInfo;
            else
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);

            return result;
        }
    }
}
