/*
 * Result of adding a remote access rule: the stored rule, or an Error.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.RemoteAccess
{
    public class RemoteAccessRuleAddResult : HasErrorResult
    {
        public RemoteAccessRuleDto RemoteAccessRule { get; set; }
    }
}
