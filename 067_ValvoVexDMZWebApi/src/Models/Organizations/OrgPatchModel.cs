namespace ValvoVex.DMZ.WebApi.Models.Organizations
{
    /// <summary>
    ///     Defines the <see cref="OrgPatchModel" />
    /// </summary>
    public class OrgPatchModel : PatchModelBase
    {
        /// <summary>
        ///     Gets or sets the Name
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        ///     Gets or sets the ShortName
        /// </summary>
        public string ShortName { get; set; }

        /// <summary>
        ///     Gets or sets the BaseUrl
        /// </summary>
        public string BaseUrl { get; set; }

        /// <summary>
        ///     Gets or sets the Notes
        /// </summary>
        public string Notes { get; set; }
    }
}
