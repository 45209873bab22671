/*
 * Deletes a user by ID through the user engine and reports only success or an error. On failure,
 * the global engine's code and description are recorded, using a small map that turns codes into
 * error categories.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Users;
using ValvoVex.DMZ.ClassLib;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Users
{
    public class DeleteUserHandler : IRequestHandler<UserRequest, HasErrorResult>
    {
        private readonly IUserEngine _userEngine;
        private readonly IGlobalEngine _globalEngine;
        /// <summary>
        /// Codes 2010 and 2020 both become Forbidden. The mapping of any other code is left to
        /// SetError.
        /// </summary>
        private readonly Dictionary<
            int,
            ErrorType
        > _errorCodesToErrorTypes = new Dictionary<int, ErrorType>
        {
            { 2010, ErrorType.Forbidden },
            { 2020, ErrorType.Forbidden }
        };

        public DeleteUserHandler(IUserEngine userEngine, IGlobalEngine globalEngine)
        {
            _userEngine = userEngine;
            _globalEngine = globalEngine;
        }

        public HasErrorResult Handle(UserRequest request)
        {
            // Only a false return is treated as failure; the result stays error-free otherwise.
            bool success = _userEngine.UserDelete(request.Id, "0" /*don't lock locked groups*/);
            HasErrorResult result = new HasErrorResult();
            if (!success)
            {
                // The global engine is read after the failed delete to get its error.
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
