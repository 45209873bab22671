using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Packages.Models;
using ValvoVex.DMZ.Application.Contracts.Packages.Models.Entities;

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
