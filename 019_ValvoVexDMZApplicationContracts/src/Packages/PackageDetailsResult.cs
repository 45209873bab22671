using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Packages
{
    /// <summary>
    /// Result from fetching information about a given package
    /// </summary>
    public class PackageDetailsResult : HasErrorResult
    {
        /// <summary>
        /// The sought after package details.
        /// </summary>
        public PackageDto Package { get; set; }
    }
}
