namespace ValvoVex.DMZ.WebApi.Models.Groups
{
    /// <summary>
    /// Defines the <see cref="BaseGroupModel" />
    /// </summary>
    public class BaseGroupModel
    {
        /// <summary>
        /// Gets or sets the Name
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the Description
        /// </summary>
        public string Description { get; set; }
    }
}
