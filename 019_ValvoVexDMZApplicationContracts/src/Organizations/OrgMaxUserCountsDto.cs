namespace ValvoVex.DMZ.Application.Contracts.Organizations
{
    /// <summary>
    /// Holds the maximum user counts of an organization, one limit for each kind of user.
    /// </summary>
    public class OrgMaxUserCountsDto
    {
        /// <summary>
        /// The maximum number of Total Users allowed in this Organization
        /// </summary>
        public int TotalUsers { get; set; }

        /// <summary>
        /// The maximum number of End Users allowed in this Organization
        /// </summary>
        public int EndUsers { get; set; }

        /// <summary>
        /// The maximum number of Temp Users allowed in this Organization
        /// </summary>
        public int TempUsers { get; set; }
    }
}
