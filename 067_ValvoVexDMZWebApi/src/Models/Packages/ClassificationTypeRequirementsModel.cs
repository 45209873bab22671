/*
 * Model stating whether a classification field is mandatory and listing the package classification
 * types.
 */
using System.Collections.Generic;

namespace ValvoVex.DMZ.WebApi.Models.Packages
{
    public class ClassificationTypeRequirementsModel
    {
        public bool IsClassificationFieldRequired { get; set; }

        public IEnumerable<PackageClassificationTypeModel> ClassificationTypes { get; set; }
    }
}
