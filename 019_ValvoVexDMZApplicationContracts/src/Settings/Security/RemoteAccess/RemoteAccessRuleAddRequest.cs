/*
 * Input for a new remote access rule: rule kind, host, permit type, a priority enum and a comment;
 * the stored DTO holds the priority as an int instead.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.RemoteAccess
{
    public class RemoteAccessRuleAddRequest : IRequest
    {
        public RemoteAccessRuleRules Rule { get; set; }
        public string Host { get; set; }
        public RemoteAccessRulePermits PermitType { get; set; }
        public RemoteAccessRulePriorities Priority { get; set; }
        public string Comment { get; set; }
    }
}
