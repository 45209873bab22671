namespace ValvoVex.DMZ.WebApi.Models.Organizations
{

    /// <summary>
    /// Model returned from the organization max user counts resources
    /// </summary>
    public class OrgMaxUserCountsModel
    {
        /// <summary>
        /// Gets or sets maximum of total users allowed
        /// </summary>
        public int TotalUsers { get; set; }

        /// <summary>
        /// Gets or sets maximum of end user counts allowed.
        /// </summary>
        public int EndUsers { get; set; }

        /// <summary>
        /// Gets or sets maximum of temporary user counts allowed.
        /// </summary>
        public int TempUsers { get; set; }
    }
}
