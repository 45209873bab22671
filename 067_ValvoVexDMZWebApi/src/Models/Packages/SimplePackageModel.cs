using System.Collections.Generic;

namespace ValvoVex.DMZ.WebApi.Models.Packages
{
    /// <summary>
    /// Model that describes simple package data that could be accepted in the integrations
    /// </summary>
    public class SimplePackageModel : CommonPackagesModel
    {
        /// <summary>
        /// Gets or sets a model's ToRecipients property.
        /// ToRecipients specifies a package's recipients.
        /// </summary>
        public List<string> ToRecipients { get; set; }
    }
}
