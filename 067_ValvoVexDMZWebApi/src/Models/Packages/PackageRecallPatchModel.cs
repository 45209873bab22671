/*
 * Patch request body that sets a package's recalled flag.
 */
using System.Web.Http;

namespace ValvoVex.DMZ.WebApi.Models.Packages
{
    public class PackageRecallPatchModel : PatchModelBase
    {
        /// <summary>
        /// Required, so an omitted value fails model binding instead of silently becoming false.
        /// </summary>
        [HttpBindRequired]
        public bool Recalled { get; set; }
    }
}
