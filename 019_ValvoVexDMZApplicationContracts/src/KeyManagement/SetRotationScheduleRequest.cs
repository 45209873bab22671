/*
 * Carries a rotation schedule of per-weekday windows for the organization in the base request.
 */
using ValvoVex.DMZ.Application.Contracts.Organizations;

namespace ValvoVex.DMZ.Application.Contracts.KeyManagement
{
    public class SetRotationScheduleRequest : OrgRequest
    {
        public KeyRotationSchedule Schedule { get; set; }
    }
}
