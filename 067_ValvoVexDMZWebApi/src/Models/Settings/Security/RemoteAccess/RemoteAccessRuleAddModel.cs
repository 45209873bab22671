using ValvoVex.DMZ.Application.Contracts.Settings.Security.RemoteAccess;
using ValvoVex.DMZ.WebApi.Infrastructure.Attributes;

namespace ValvoVex.DMZ.WebApi.Models.Settings.Security.RemoteAccess
{
    /// <summary>
    /// Input for adding a remote access rule. Rule and Priority are enums here, while
    /// RemoteAccessRuleModel returns Priority as a string.
    /// </summary>
    public class RemoteAccessRuleAddModel
    {
        /// <summary>
        /// Gets or sets whether to Deny or Permit
        /// </summary>
        public RemoteAccessRuleRules Rule { get; set; }

        /// <summary>
        /// Required: Gets or sets host name, partial host name, or IPv4 masks
        /// to filter user remote access to this server.
        /// </summary>
        [SwaggerRequired]
        public string Host { get; set; }

        /// <summary>
        /// Required: Gets or sets the type(s) of access to Permit/Deny.
        /// </summary>
        [SwaggerRequired]
        public RemoteAccessRulePermits PermitType { get; set; }

        /// <summary>
        /// Gets or sets the priority level for the rule setting.
        /// </summary>
        public RemoteAccessRulePriorities Priority { get; set; }

        /// <summary>
        /// Gets or sets an optional comment.
        /// </summary>
        public string Comment { get; set; }
    }
}
