using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Organizations
{
    /// <summary>
    /// Result of modifying or creating an Organization
    /// </summary>
    public class OrgInfoResult : HasErrorResult
    {
        /// <summary>
        /// The resultant profile from the request.
        /// </summary>
        public OrgInfoDto OrgInfo { get; set; }
    }
}
