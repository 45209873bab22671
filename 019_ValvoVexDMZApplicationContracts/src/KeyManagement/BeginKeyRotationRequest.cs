/*
 * Starts key rotation for the base request's organization, with a passphrase and a schedule.
 */
using ValvoVex.DMZ.Application.Contracts.Organizations;

namespace ValvoVex.DMZ.Application.Contracts.KeyManagement
{
    public class BeginKeyRotationRequest : OrgRequest
    {
        public string Passphrase { get; set; }
        public KeyRotationSchedule Schedule { get; set; }
    }
}
