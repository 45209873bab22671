/*
 * Returns one page of the current user's address book. The request's page size is clamped and its
 * paging checked, and then the user engine is queried with search text, sort field, direction,
 * page and page size. The engine also fills an OutCollectionInfo, which supplies the actual paging
 * and sort fields for the result. The contacts are mapped to ContactDto with AutoMapper, and a
 * null list becomes an error taken from the global engine.
 */
using AutoMapper;
using ValvoVex.DMZ.Application.Contracts.Contacts;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;
using System.Collections.Generic;
using System.Linq;

namespace ValvoVex.DMZ.Application.Contacts {

    public class ContactListHandler : IRequestHandler<ContactListRequest, ContactListResult> {

        // Maps internal error codes to abstract Application level errors
        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType> {
            {100, ErrorType.Ok}
        };

        // Constructors
        public ContactListHandler(IUserEngine userEngine, IGlobalEngine globalEngine, ICurrentUser currentUser) {
            _userEngine = userEngine;
            _globalEngine = globalEngine;
            _currentUser = currentUser;
        }

        // Handlers
        public ContactListResult Handle(ContactListRequest request) {
            var result = new ContactListResult();
            // The size is clamped before validation; a failed paging check has already written its
            // error into result.
            request.ClampPageSize();
            if (!request.IsPagingValid(result))
                return result;

            var resultInfo = new OutCollectionInfo();
            // resultInfo is passed by ref and filled by the engine; the later page-size check and
            // the paging and sort fields all read it.
            var contacts = _userEngine.UserListUserAddressBook(_currentUser.ID, ref resultInfo, request.SearchString, request.SortField, request.IsSortAscending() ? "asc" : "desc", request.Page, request.PerPage);
            if (contacts != null) {
                // The page size is checked again against the engine's reported info, and only once
                // a list has come back.
                if (!request.IsPageSizeValid(resultInfo, result))
                    return result;

                result.Contacts = contacts.Select(Mapper.Map<SILContact, ContactDto>).ToList();
                result.SetActualPaging(resultInfo);
                result.SetActualSortedFields(resultInfo);
            }
            else {
                // A null list is the engine's failure signal; the only entry in the map sends code
                // 100 to Ok.
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
            }
            return result;
        }
        #region Private fields ..............................................................................

        private readonly IUserEngine _userEngine;
        private readonly IGlobalEngine _globalEngine;
        private readonly ICurrentUser _currentUser;
        #endregion

    }
}
