/*
 * Deletes a package from a mailbox for the current user. After the permission check, the message
 * engine's delete is called with the current user's ID and throwError set. A false return copies
 * the global engine's error into the result, with codes mapped through a static table.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Packages;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Packages
{
    public class PackageDeleteHandler : BaseCheckPermissionHandler,
        IRequestHandler<PackageRequest, HasErrorResult>
    {
        /// <summary>
        /// The table is static and shared by all instances; codes 2020 and 2058 both map to
        /// Forbidden.
        /// </summary>
        private static readonly Dictionary<int, ErrorType> ErrorCodeMap = new Dictionary<int, ErrorType>
        {
            { 2020, ErrorType.Forbidden },
            { 2058, ErrorType.Forbidden },
        };

        private readonly IMsgEngine _msgEngine;
        private readonly IGlobalEngine _globalEngine;
        private readonly ICurrentUser _currentUser;

        public PackageDeleteHandler(
            IMsgEngine msgEngine,
            IGlobalEngine globalEngine,
            ICurrentUser user,
            ISILGetMsg silMsg)
            : base(silMsg)
        {
            _msgEngine = msgEngine;
            _globalEngine = globalEngine;
            _currentUser = user;
        }

        public HasErrorResult Handle(PackageRequest request)
        {
            var result = new HasErrorResult();
            if (!IsAllowedToUseEndpoint(result, () => !_currentUser.IsSysAdminOrHigher() && !_currentUser.IsSysAdminActingAsAnOrgAdmin()))
            {
                return result;
            }

            // Only a false return is handled here; a true return leaves the result without an
            // error.
            if (!_msgEngine.MsgDelete(
                request.Id,
                request.MailboxId,
                _currentUser.ID,
                throwError: true))
            {
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, ErrorCodeMap);
            }

            return result;
        }
    }
}
