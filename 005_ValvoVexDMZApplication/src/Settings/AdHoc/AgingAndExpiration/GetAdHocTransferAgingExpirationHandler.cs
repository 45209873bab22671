/*
 * Returns the current org's ad hoc transfer aging and expiration settings. Access is checked
 * first, and the engine is read only when that check passes. A null from the engine becomes an
 * error built from the code and text IGlobalEngine holds. Otherwise the settings are placed on the
 * result.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Settings.AdHocTransfer;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Settings.AdHoc.AgingAndExpiration
{
    public class GetAdHocTransferAgingExpirationHandler : IRequestHandler<AdHocTransferAgingExpirationRequest, AdHocTransferAgingExpirationResult>
    {
        private readonly IHandlerAccessChecker _handlerAccessChecker;
        private readonly IOrgEngine _orgEngine;
        private readonly IGlobalEngine _globalEngine;
        private readonly ICurrentUser _currentUser;

        /// <summary>
        /// Codes 2020 and 2072 both become BadRequest. Any other code is left to SetError's own
        /// handling.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            { 2020, ErrorType.BadRequest },
            { 2072, ErrorType.BadRequest }
        };

        public GetAdHocTransferAgingExpirationHandler(
            IHandlerAccessChecker handlerAccessChecker,
            IOrgEngine orgEngine,
            IGlobalEngine globalEngine,
            ICurrentUser currentUser
        )
        {
            _handlerAccessChecker = handlerAccessChecker;
            _orgEngine = orgEngine;
            _globalEngine = globalEngine;
            _currentUser = currentUser;
        }

        public AdHocTransferAgingExpirationResult Handle(AdHocTransferAgingExpirationRequest request)
        {
            var result = new AdHocTransferAgingExpirationResult();

            // Stops when the user is below the User permission level, or when
            // CheckIsSysAdminInSystemOrg returns true. Both checks receive result, so the object
            // returned here carries whatever they set on it.
            if (!_handlerAccessChecker.CheckUserHasMinPermission(result, UserPermissionType.User) ||
                _handlerAccessChecker.CheckIsSysAdminInSystemOrg(result, true))
                return result;

            var agingExpiration = _orgEngine.InstGetAHTAgingExpiration(_currentUser.InstID, false);

            // Null is the engine's failure signal. The reason is read from IGlobalEngine right
            // after the call, so the code and text describe this failure.
            if (agingExpiration == null)
            {
                result.SetError(
                    _globalEngine.ErrorCode,
                    _globalEngine.ErrorDescription,
                    _errorCodeMap);
            }
            else
            {
                result.AdHocTransferAgingExpirationDto = agingExpiration;
            }

            return result;
        }
    }
}
