/*
 * Adds an OrderIndex to the basic classification type's fields.
 */
using ValvoVex.DMZ.Application.Contracts.Packages;

namespace ValvoVex.DMZ.WebApi.Models.Packages
{
    public class PackageClassificationTypeModel: SimplePackageClassificationTypeModel
    {
        public int OrderIndex { get; set; }
    }
}
