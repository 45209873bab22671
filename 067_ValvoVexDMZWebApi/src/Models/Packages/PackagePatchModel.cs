namespace ValvoVex.DMZ.WebApi.Models.Packages
{
    /// <summary>
    /// Patch model for Package entity
    /// </summary>
    /// <remarks>
    /// Model properties should keep using nullable value types, nullable collection types and nullable references to complex types.
    /// </remarks>
    public class PackagePatchModel : PatchModelBase
    {
        /// <summary>
        /// Gets or sets recalled state of Package
        /// </summary>
        public bool? Recalled { get; set; }

        /// <summary>
        /// Gets or sets isNew state of Package
        /// </summary>
        public bool? IsNew { get; set; }
    }
}
