/*
 * Request carrying the fields for a new organization: name, short name, passphrase and technical
 * contact details.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.Organizations
{
    public class OrgAddRequest : IRequest
    {
        public string Name { get; set; }
        public string ShortName { get; set; }
        public string PassPhrase { get; set; }
        public string TechName { get; set; }
        public string TechPhone { get; set; }
        public string TechEmail { get; set; }
    }
}
