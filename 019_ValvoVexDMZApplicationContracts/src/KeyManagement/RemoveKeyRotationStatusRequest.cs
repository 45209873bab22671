/*
 * Asks to remove the stored rotation status for the base request's organization.
 */
using ValvoVex.DMZ.Application.Contracts.Organizations;

namespace ValvoVex.DMZ.Application.Contracts.KeyManagement
{
    public class RemoveKeyRotationStatusRequest : OrgRequest
    {
    }
}
