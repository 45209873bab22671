/*
 * Pairs an organization id, passed to the OrgRequest base, with a passphrase to check. The
 * parameterless constructor leaves both at their defaults so they can be filled one property at a
 * time.
 */
using ValvoVex.DMZ.Application.Contracts.Organizations;

namespace ValvoVex.DMZ.Application.Contracts.KeyManagement
{
    public class ValidateOrgKeyPassphraseRequest : OrgRequest
    {
        public ValidateOrgKeyPassphraseRequest()
        {

        }

        public ValidateOrgKeyPassphraseRequest(int orgId, string passphrase)
            : base(orgId)
        {
            Passphrase = passphrase;
        }

        public string Passphrase { get; set; }
    }
}
