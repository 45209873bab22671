using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Organizations
{
    /// <summary>
    /// Result of modifying the UI configuration for an Organization.
    /// </summary>
    public class OrgUpdateUiConfigurationResult : HasErrorResult
    {
        /// <summary>
        /// The resultant organization ui configuration from the request.
        /// </summary>
        public OrgUiConfigurationDto OrgUiConfiguration { get; set; }
    }
}
