/*
 * Returns the resulting per-class expiration policy ids together with the inherited error state.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.UserAuth
{
    public class UserClassExpirationPolicyPatchResult : HasErrorResult
    {
        public UserClassExpirationPolicyDto UserClassExpirationPolicy { get; set; }
    }
}
