/*
 * Asks to remove the stored rotation estimate for the base request's organization.
 */
using ValvoVex.DMZ.Application.Contracts.Organizations;

namespace ValvoVex.DMZ.Application.Contracts.KeyManagement
{
    public class RemoveKeyRotationEstimateRequest : OrgRequest
    {
    }
}
