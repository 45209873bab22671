/*
 * Asks for the key rotation status of the organization in the base OrgRequest.
 */
using ValvoVex.DMZ.Application.Contracts.Organizations;

namespace ValvoVex.DMZ.Application.Contracts.KeyManagement
{
    public class GetKeyRotationStatusRequest : OrgRequest
    {
    }
}
