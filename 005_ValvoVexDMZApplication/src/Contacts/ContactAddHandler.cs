using AutoMapper;
using ValvoVex.DMZ.Application.Contracts.Contacts;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;
using System.Collections.Generic;
using System.Linq;

namespace ValvoVex.DMZ.Application.Contacts {
    public class ContactAddHandler : IRequestHandler<ContactAddRequest, ContactDetailsResult> {

        // Maps internal error codes to abstract Application level errors
        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType> {
            {2020, ErrorType.NotFound},
            {2076, ErrorType.UnprocessableEntity},
            {2010, ErrorType.UnprocessableEntity},
            {2412, ErrorType.UnprocessableEntity},
            {2850, ErrorType.UnprocessableEntity},
            {3116, ErrorType.UnprocessableEntity},
            {2078, ErrorType.Conflict},
            {2040, ErrorType.Ok},
            {100, ErrorType.Ok},
        };
        
        // Constructors
        public ContactAddHandler(IUserEngine userEngine, IGlobalEngine globalEngine, ISILGetMsg i18N, ICurrentUser currentUser) {
            _userEngine = userEngine;
            _globalEngine = globalEngine;
            _i18N = i18N;
            _currentUser = currentUser;
        }


        // Handlers
        public ContactDetailsResult Handle(ContactAddRequest request) {
            var result = new ContactDetailsResult();
            var email = request.Email;
            var name = request.Name;

            // This search string represents the API that the engine currently provides. It is subject to change.
            if (_userEngine.UserAddrBookCheckEntryExists(email, name, ""))
            {
                SetParameterError(2078, 30400, email);
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
                return result;
            }

            if (_userEngine.UserUnregAddrBookAddEntry(email, name, "", false))
            {
                // Because of the way the engine API works, we need to query the datastore to return a ContactDetailsResult
                var resultInfo = new OutCollectionInfo();
                // The new entry is read back by filtering on the email and taking the first of up
                // to 25 rows sorted by name; with no row, the mapped contact comes from a null
                // source.
                var contact = _userEngine.UserListUserAddressBook(_currentUser.ID, ref resultInfo, email, "Name", "asc", 1, 25).FirstOrDefault();
                result.Contact = Mapper.Map<SILContact, ContactDto>(contact);
            }
            else
            {
                // if an entry exists, we can't determine if they're registered unless we query with a LIKE...so we have two possible error messages.
                if(_globalEngine.ErrorCode == 2020) {
                    _globalEngine.ErrorDescription = _i18N.GetMsg(90515); // Entry already exists in Address Book.
                }
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
            }

            return result;
        }
        #region Private fields ..............................................................................

        private readonly IUserEngine _userEngine;
        private readonly IGlobalEngine _globalEngine;
        private readonly ISILGetMsg _i18N;
        private readonly ICurrentUser _currentUser;
        #endregion 

        /// <summary>Sets the error code and error description for a query string parameter</summary>
        private void SetParameterError(int errorCode, int errorDescription, string parameter) {
            _globalEngine.ErrorCode = errorCode;
            _globalEngine.ErrorDescription = _i18N.GetMsg(errorDescription, parameter);
        }
    }
}
