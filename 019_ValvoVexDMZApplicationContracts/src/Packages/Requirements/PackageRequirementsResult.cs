using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;

namespace ValvoVex.DMZ.Application.Contracts.Packages.Requirements
{
    /// <summary>
    /// Result of requesting package or request package requirement details.
    /// </summary>
    public class PackageRequirementsResult : IHasErrorResult
    {
        /// <summary>
        /// Requested Package requirements.
        /// </summary>
        public PackageRequirementsDto PackageRequirements { get; set; }

        /// <summary>
        /// Success is defined only by the absence of an Error. PackageRequirements may still be
        /// null when this is true.
        /// </summary>
        public bool IsSuccessful => Error == null;

        public Error Error { get; set; }
    }
}
