/*
 * Stored remote access rule with Id, OrgId and an integer Priority, unlike the enum used when
 * adding, plus a HostnameLookup string alongside Host.
 */
namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.RemoteAccess
{
    public class RemoteAccessRuleDto
    {
        public int Id { get; set; }
        public int OrgId { get; set; }
        public RemoteAccessRuleRules Rule { get; set; }
        public string Host { get; set; }
        public RemoteAccessRulePermits PermitType { get; set; }
        public string Comment { get; set; }
        public int Priority { get; set; }
        public string HostnameLookup { get; set; }
    }

}
