namespace ValvoVex.DMZ.Application.Contracts.Organizations
{
    /// <summary>
    /// Carries the new maximum user counts for the organization named by the inherited OrgId. The
    /// limits are not checked against one another here.
    /// </summary>
    public class OrgUpdateMaxUserCountsRequest : OrgRequest
    {
        /// <summary>
        /// The maximum number of Total Users allowed in the Org
        /// </summary>
        public int TotalUsers { get; set; }

        /// <summary>
        /// The maximum number of End Users allowed in the Org
        /// </summary>
        public int EndUsers { get; set; }

        /// <summary>
        /// The maximum number of Temp Users allowed in the Org
        /// </summary>
        public int TempUsers { get; set; }
    }
}
