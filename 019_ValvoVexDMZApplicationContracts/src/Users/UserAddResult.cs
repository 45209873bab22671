/*
 * Carries the created user as UserAdded, plus inherited error state.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Users;

public class UserAddResult : HasErrorResult
{
    public UserDto UserAdded { get; set; }
}
