using ValvoVex.DMZ.Application.Contracts.Settings.Security.RemoteAccess;

namespace ValvoVex.DMZ.WebApi.Models.Settings.Security.RemoteAccess
{
    /// <summary>
    /// Remote access rule as returned to clients. Id, OrgId, Priority and HostnameLookup are all
    /// strings, not typed values, so input and output shapes differ.
    /// </summary>
    public class RemoteAccessRuleModel
    {
        /// <summary>
        /// Gets or sets the unique ID
        /// </summary>
        public string Id { get; set; }

        /// <summary>
        /// Gets or sets the owning organization ID
        /// </summary>
        public string OrgId { get; set; }

        /// <summary>
        /// Gets or sets whether to Deny or Permit
        /// </summary>
        public RemoteAccessRuleRules Rule { get; set; }

        /// <summary>
        /// Gets or sets host name, partial host name, or IPv4/IPv6 masks
        /// to filter user remote access to this server.
        /// </summary>
        public string Host { get; set; }

        /// <summary>
        /// Gets or sets the type(s) of access to Permit/Deny.
        /// </summary>
        public RemoteAccessRulePermits PermitType { get; set; }

        /// <summary>
        /// Gets or sets an optional comment.
        /// </summary>
        public string Comment { get; set; }

        /// <summary>
        /// Gets or sets the priority level for the rule setting.
        /// </summary>
        public string Priority { get; set; }

        /// <summary>
        /// Gets or sets whether to do a reverse-DNS lookup on user's IP address.
        /// </summary>
        public string HostnameLookup { get; set; }
    }
}
