/*
 * Carries the added expiration policy, alongside the error state inherited from HasErrorResult.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.UserAuth
{
    public class ExpirationPolicyAddResult : HasErrorResult
    {
        public ExpirationPolicyDto ExpirationPolicy { get; set; }
    }
}
