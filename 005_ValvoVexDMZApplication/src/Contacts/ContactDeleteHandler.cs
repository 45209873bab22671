/*
 * Deletes an unregistered address-book contact, one whose id starts with the unreg_ prefix. It
 * strips the prefix to get the email and passes that to the user engine. If the delete fails, the
 * result gets the engine's last error code and description, which are read from the shared global
 * engine.
 */
using ValvoVex.DMZ.Application.Contracts.Contacts;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contacts {

    public class ContactDeleteHandler : IRequestHandler<ContactDeleteRequest, HasErrorResult> {

        private const string UNREG_PREFIX = "unreg_";

        // Maps internal error codes to abstract Application level errors
        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType> {
            {2850, ErrorType.BadRequest},
            {2040, ErrorType.Ok}
        };

        // Constructors
        public ContactDeleteHandler(IGlobalEngine globalEngine, IUserEngine userEngine, ISILGetMsg i18N) {
            _globalEngine = globalEngine;
            _userEngine = userEngine;
            _i18N = i18N;
        }

        // Handlers
        public HasErrorResult Handle(ContactDeleteRequest request) {
            var result = new HasErrorResult();

            // Ids without the prefix are rejected before any engine call, with code 2850, which
            // the map turns into BadRequest.
            if (!request.Id.StartsWith(UNREG_PREFIX)) {
                result.SetError(2850, _i18N.GetMsg(30406), _errorCodeMap);
                return result;
            }
            // An id such as unreg_abc yields abc.
            string email = request.Id.Replace(UNREG_PREFIX, string.Empty);

            // The engine signals failure only by returning false, so the error code and
            // description must be read from the global engine after this call.
            if (!_userEngine.UserUnregAddrBookDeleteEntry(email))
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);

            return result;

        }
        #region Private fields ..............................................................................

        private readonly IGlobalEngine _globalEngine;
        private readonly IUserEngine _userEngine;
        private readonly ISILGetMsg _i18N;

        #endregion

    }
}
