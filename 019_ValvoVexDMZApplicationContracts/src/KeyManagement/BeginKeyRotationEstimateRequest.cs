/*
 * Asks for a key rotation estimate for the organization in the base OrgRequest.
 */
using ValvoVex.DMZ.Application.Contracts.Organizations;

namespace ValvoVex.DMZ.Application.Contracts.KeyManagement
{
    public class BeginKeyRotationEstimateRequest : OrgRequest
    {
    }
}
