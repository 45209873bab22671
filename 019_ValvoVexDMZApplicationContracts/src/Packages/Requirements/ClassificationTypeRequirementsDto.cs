using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contracts.Packages.Requirements
{
    /// <summary>
    /// DTO of Package Classification Type requirement details. 
    /// </summary>
    public class ClassificationTypeRequirementsDto
    {
        /// <summary>
        /// If a classification field is required when processing packages or requests.
        /// </summary>
        public bool IsClassificationFieldRequired { get; set; }

        /// <summary>
        /// The available list of package classification types for selection.
        /// </summary>
        public IEnumerable<PackageClassificationType> ClassificationTypes { get; set; } = new List<PackageClassificationType>();
    }
}
