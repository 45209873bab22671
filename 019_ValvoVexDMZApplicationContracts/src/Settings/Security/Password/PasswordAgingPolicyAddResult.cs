/*
 * Result of adding a password aging policy: the stored policy, or an Error.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.Password
{
    public class PasswordAgingPolicyAddResult : HasErrorResult
    {
        public PasswordAgingPolicyDto PasswordAgingPolicy { get; set; }
    }
}
