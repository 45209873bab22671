/*
 * Result of a user class policy assignment, returning the policy Ids per class, or an Error.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.Password
{
    public class UserClassPasswordAgingPolicyPatchResult : HasErrorResult
    {
        public UserClassPasswordAgingPolicyDto UserClassPasswordAgingPolicy { get; set; }
    }
}
