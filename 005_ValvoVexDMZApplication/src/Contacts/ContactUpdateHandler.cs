/*
 * Updates the email and/or name of an unregistered contact in the address book and returns the
 * stored contact. Handle checks that the id carries the "unreg_" prefix, strips it, loads the
 * entry, and requires at least one new value, in that order. Any field not supplied keeps its
 * stored value. After a successful change it reads the contact back from the current user's
 * address book and maps it to a ContactDto. Every failure goes through SetError with this
 * handler's error map.
 */
using System.Collections.Generic;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.Contacts;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Contacts
{
    public class ContactUpdateHandler : IRequestHandler<ContactUpdateRequest, ContactDetailsResult>
    {
        private readonly IUserEngine _userEngine;
        private readonly IGlobalEngine _globalEngine;
        private readonly ISILGetMsg _i18N;
        private readonly ICurrentUser _currentUser;

        /// <summary>
        /// Here 2020 is classified as NotFound, and 2850, the no-data case below, as
        /// ValidationError.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            {2076, ErrorType.ValidationError},
            {2412, ErrorType.ValidationError},
            {2078, ErrorType.Conflict},
            {2850, ErrorType.ValidationError},
            {2040, ErrorType.InternalError},
            {2020, ErrorType.NotFound},
        };

        public ContactUpdateHandler(IUserEngine userEngine, IGlobalEngine globalEngine, ISILGetMsg i18N, ICurrentUser currentUser)
        {
            _userEngine = userEngine;
            _globalEngine = globalEngine;
            _i18N = i18N;
            _currentUser = currentUser;
        }

        public ContactDetailsResult Handle(ContactUpdateRequest request)
        {
            var result = new ContactDetailsResult();
            if (!IsValidUnregUserId(request, result))
            {
                return result;
            }

            // For example, "unreg_42" becomes "42"; Replace removes every occurrence of "unreg_",
            // not just the leading one.
            var userId = request.Id.Replace("unreg_", "");
            var currentContact = _userEngine.UserUnregAddrBookGetEntry(userId);
            if (!IsCurrentUserHasContactInAddrBook(currentContact, result))
            {
                return result;
            }

            // This runs after the lookup, so an unknown contact is reported before missing update
            // data.
            if (!IsUpdateDataWasProvided(request, result))
            {
                return result;
            }

            // For example, a request with only a name keeps the stored email and writes the new
            // name.
            var email = request.EmailIsEmpty ? currentContact.Email : request.Email;
            var name = request.NameIsEmpty ? currentContact.Name : request.Name;
            if (_userEngine.UserUnregAddrBookChangeEntry(userId, email, name))
            {
                var info = new OutCollectionInfo();

                // The address book is searched with the email as filter, sorted by Name ascending,
                // page 1 of 25, and the first match, or null if none, is taken.
                var contact = _userEngine
                    .UserListUserAddressBook(_currentUser.ID, ref info, email, "Name", "asc", 1, 25)
                    .FirstOrDefault();

                result.Contact = AutoMapper.Mapper.Map<SILContact, ContactDto>(contact);
            }
            else
            {
                // A failed change reports the global engine's error code and text.
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
            }

            return result;
        }

        /// <summary>
        /// True when email, name or both were supplied; otherwise the result gets code 2850 with
        /// message 30406.
        /// </summary>
        private bool IsUpdateDataWasProvided(ContactUpdateRequest message, ContactDetailsResult result)
        {
            if (!message.EmailIsEmpty || !message.NameIsEmpty)
            {
                return true;
            }

            SetError(result, 2850, 30406);
            return false;
        }

        private bool IsCurrentUserHasContactInAddrBook(SILContact currentContact, ContactDetailsResult result)
        {
            if (currentContact != null)
            {
                return true;
            }

            SetError(result, 2020, 30539);
            return false;
        }

        /// <summary>
        /// An id without the "unreg_" prefix gets the same 2020 error and message 30539 as a
        /// contact that is not found.
        /// </summary>
        private bool IsValidUnregUserId(ContactUpdateRequest message, ContactDetailsResult result)
        {
            if (message.Id.StartsWith("unreg_"))
            {
                return true;
            }

            SetError(result, 2020, 30539);
            return false;
        }

        /// <summary>
        /// Resolves messageCode to text through _i18N, and errorCode is classified through this
        /// handler's map.
        /// </summary>
        private void SetError(IHasErrorResult result, int errorCode, int messageCode)
        {
            result.SetError(errorCode, _i18N.GetMsg(messageCode), _errorCodeMap);
        }
    }
}
