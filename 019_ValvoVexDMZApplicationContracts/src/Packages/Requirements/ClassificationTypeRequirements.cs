/*
 * Holds whether a classification field is required and the allowed types; the list starts empty,
 * not null.
 */
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contracts.Packages.Requirements
{
    public class ClassificationTypeRequirements
    {
        public bool IsClassificationFieldRequired { get; set; }

        public IEnumerable<PackageClassificationType> ClassificationTypes { get; set; } = new List<PackageClassificationType>();
    }
}
