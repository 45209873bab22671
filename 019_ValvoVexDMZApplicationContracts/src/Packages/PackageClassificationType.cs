namespace ValvoVex.DMZ.Application.Contracts.Packages
{
    /// <summary>
    /// Simple representation of PackageClassificationType
    /// </summary>
    public class PackageClassificationType
    {
        /// <summary>
        /// The id of the package classification type
        /// </summary>
        public int Id { get; set; }

        /// <summary>
        /// The value of the package classification type
        /// </summary>
        public string Value { get; set; }

        /// <summary>
        /// The ordering of the package classification type in the package classification type list
        /// </summary>
        public int OrderIndex { get; set; }
    }
}
