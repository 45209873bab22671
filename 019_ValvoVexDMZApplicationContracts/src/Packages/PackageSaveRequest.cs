using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contracts.Packages
{
    /// <summary>
    /// Package area save request
    /// </summary>
    public class PackageSaveRequest : BasePackageRequest
    {
        /// <summary>
        /// Gets or sets the type.
        /// </summary>
        /// <value>
        /// The type.
        /// </value>
        public PackageType Type { get; set; }
        /// <summary>
        /// Gets or sets the recipient list to.
        /// </summary>
        /// <value>
        /// The recipient list to.
        /// </value>
        public List<string> RecipToList { get; set; }
        /// <summary>
        /// Gets or sets the recipient list cc.
        /// </summary>
        /// <value>
        /// The recipient list cc.
        /// </value>
        public List<string> RecipCCList { get; set; }
        /// <summary>
        /// Gets or sets the recipient list bcc.
        /// </summary>
        /// <value>
        /// The recipient list bcc.
        /// </value>
        public List<string> RecipBCCList { get; set; }
    }
}
