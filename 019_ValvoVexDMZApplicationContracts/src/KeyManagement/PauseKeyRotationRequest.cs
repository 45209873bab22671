/*
 * Asks to pause key rotation for the organization in the base OrgRequest.
 */
using ValvoVex.DMZ.Application.Contracts.Organizations;

namespace ValvoVex.DMZ.Application.Contracts.KeyManagement
{
    public class PauseKeyRotationRequest : OrgRequest
    {
    }
}
