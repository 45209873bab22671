/*
 * Asks for a random passphrase for the organization in the base OrgRequest.
 */
using ValvoVex.DMZ.Application.Contracts.Organizations;

namespace ValvoVex.DMZ.Application.Contracts.KeyManagement
{
    public class GetRandomOrgPassphraseRequest : OrgRequest
    {
    }
}
