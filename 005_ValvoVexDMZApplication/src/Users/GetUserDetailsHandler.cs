/*
 * Loads one user's details from the user engine by ID and wraps the user in a UserDetailsResult.
 * When the engine returns null, the global engine's last error is recorded, with codes 2010 and
 * 2020 both reported as Forbidden.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Users;
using ValvoVex.DMZ.ClassLib;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Users
{
    public class GetUserDetailsHandler : IRequestHandler<UserRequest, UserDetailsResult>
    {
        private readonly IUserEngine _userEngine;
        private readonly IGlobalEngine _globalEngine;
        /// <summary>
        /// Only these two codes are mapped; any other is passed to SetError without an entry.
        /// </summary>
        private readonly Dictionary<
            int,
            ErrorType
        > _errorCodesToErrorTypes = new Dictionary<int, ErrorType>
        {
            { 2010, ErrorType.Forbidden },
            { 2020, ErrorType.Forbidden }
        };

        public GetUserDetailsHandler(IUserEngine userEngine, IGlobalEngine globalEngine)
        {
            _userEngine = userEngine;
            _globalEngine = globalEngine;
        }

        public UserDetailsResult Handle(UserRequest request)
        {
            var result = new UserDetailsResult();
            // The two flags are passed as fixed values, whatever the request.
            SILUser uzer = _userEngine.UserGetDetails(request.Id, true, false);

            // A null return is the only failure signal checked here.
            if (uzer != null)
            {
                result.User = uzer;
            }
            else
            {
                result.SetError(
                    _globalEngine.ErrorCode,
                    _globalEngine.ErrorDescription,
                    _errorCodesToErrorTypes
                );
            }

            return result;
        }
    }
}
