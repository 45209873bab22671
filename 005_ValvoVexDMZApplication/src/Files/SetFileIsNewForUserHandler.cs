/*
 * Sets or clears the "new" marker on a file for a given user, for organization admins or higher.
 * After the permission and user-id checks, the request's IsNew flag picks between creating and
 * deleting that user's new-file token. The engine fills in the user record through ref. On success
 * the result carries the flag and that user mapped to a UserDto, and engine failures are reported
 * from the global engine's last error through the code table.
 */
using System.Collections.Generic;
using AutoMapper;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Files
{
    public class SetFileIsNewForUserHandler : IRequestHandler<SetIsNewForUserRequest, FileIsNewForUserResult>
    {
        private readonly IFileEngine _fileEngine;
        private readonly ISILGetMsg _i18N;
        private readonly IGlobalEngine _globalEngine;
        private readonly ICurrentUser _currentUser;

        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            {6102, ErrorType.BadRequest},
            {6150, ErrorType.DependencyConflict},
            {2092, ErrorType.DependencyConflict},
            {2040, ErrorType.BadRequest},
            {2102, ErrorType.Conflict},
            {2020, ErrorType.NotFound},
            {5100, ErrorType.InternalServerError},
        };

        public SetFileIsNewForUserHandler(
            IFileEngine fileEngine, ISILGetMsg i18N, IGlobalEngine globalEngine, ICurrentUser currentUser)
        {
            _fileEngine = fileEngine;
            _i18N = i18N;
            _globalEngine = globalEngine;
            _currentUser = currentUser;
        }

        public FileIsNewForUserResult Handle(SetIsNewForUserRequest request)
        {
            var result = new FileIsNewForUserResult();

            if (!_currentUser.IsOrgAdminOrHigher())
            {
                // This overload sets the Forbidden type directly; going through _errorCodeMap
                // would turn 2020 into NotFound.
                result.SetError(ErrorType.Forbidden, _i18N.GetMsg(90517), 2020);
                return result;
            }

            if (string.IsNullOrEmpty(request.UserId))
            {
                // A null or empty user id fails before any engine call; 5100 maps to
                // InternalServerError in the table.
                result.SetError(5100, _i18N.GetMsg(90003), _errorCodeMap);
                return result;
            }

            // Filled by whichever engine call runs below and returned mapped in the result; it is
            // not used when the call fails.
            SILUser user = new SILUser();
            var success = request.IsNew
                ? _fileEngine.FileCreateNewFileTokenForUser(request.Id, request.UserId, ref user)
                : _fileEngine.FileDeleteNewFileTokensForUser(request.Id, request.UserId, ref user);

            if (!success)
            {
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
                return result;
            }

            result.FileIsNewForUser = new FileIsNewForUserDto
            {
                IsNew = request.IsNew,
                User = Mapper.Map<Contracts.Users.UserDto>(user)
            };

            return result;
        }
    }
}
