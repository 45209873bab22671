/*
 * Result carrying the organization's maximum user counts, along with its error state.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Organizations
{
    public class OrgUpdateUserCountsResult : HasErrorResult
    {
        public OrgMaxUserCountsDto OrgMaxUserCounts { get; set; }
    }
}
