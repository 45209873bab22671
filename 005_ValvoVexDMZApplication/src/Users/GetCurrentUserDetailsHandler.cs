/*
 * Returns the details of the signed-in user by handing that user's ID to the general user-details
 * handler. On success, it overwrites the organisation and permission with the current-user values.
 */
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Users;

namespace ValvoVex.DMZ.Application.Users
{
    public class GetCurrentUserDetailsHandler : IRequestHandler<CurrentUserRequest, UserDetailsResult>
    {
        private readonly ICurrentUser _currentUser;
        private readonly IRequestHandler<UserRequest, UserDetailsResult> _userDetailsHandler;

        public GetCurrentUserDetailsHandler(
            ICurrentUser currentUser,
            IRequestHandler<UserRequest, UserDetailsResult> userDetailsHandler
        )
        {
            _currentUser = currentUser;
            _userDetailsHandler = userDetailsHandler;
        }

        public UserDetailsResult Handle(CurrentUserRequest request)
        {
            // The ID on the incoming request is never read; only _currentUser decides which user
            // is loaded.
            UserRequest userRequest = new UserRequest { Id = _currentUser.ID };
            UserDetailsResult result = _userDetailsHandler.Handle(userRequest);
            if (result.IsSuccessful)
            {
                // Happens only on success, so an error result passes through unchanged with no
                // user to modify.
                result.User.OrgID = _currentUser.InstID;
                result.User.Permission = _currentUser.Permission;
            }

            return result;
        }
    }
}
