/*
 * Carries one user's details, plus the error state from HasErrorResult.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Users;

public class UserDetailsResult : HasErrorResult
{
    public UserDto User { get; set; }
}
