/*
 * Rule action values; Deny is 0, so an unset value means Deny.
 */
namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.RemoteAccess
{
    public enum RemoteAccessRuleRules
    {
        Deny = 0,
        Allow = 1
    }
}
