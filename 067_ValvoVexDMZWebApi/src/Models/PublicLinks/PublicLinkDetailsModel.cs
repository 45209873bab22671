/*
 * Adds expiration settings and an organization id to the basic public link fields.
 */
using ValvoVex.DMZ.Application.Contracts.PublicLink;
using ValvoVex.DMZ.WebApi.Models.Users;

namespace ValvoVex.DMZ.WebApi.Models.PublicLinks
{
    public abstract class PublicLinkDetailsModel: SimplePublicLinkModel
    {
        /// <summary>
        /// Held as a string next to ExpirationType, matching how the create model takes it.
        /// </summary>
        public string ExpirationValue { get; set; }
        public ExpirationTypeEnum ExpirationType { get; set; }
        public int OrgId { get; set; }
    }
}
