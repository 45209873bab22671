using ValvoVex.DMZ.Application.Contracts.Users;
using System;

namespace ValvoVex.DMZ.Application.Contracts.PublicLink
{
    /// <summary>
    /// Common shape of a download link. It is abstract, so a concrete link type such as
    /// FilePublicLinkDto is the one that gets serialized.
    /// </summary>
    public abstract class PublicLinkDto
    {
        /// <summary>
        /// Gets or sets the identifier.
        /// </summary>
        /// <value>
        /// The Link ID.
        /// </value>
        public string Id { get; set; }
        /// <summary>
        /// Gets or sets the url.
        /// </summary>
        /// <value>
        /// The download URL.
        /// </value>
        public string Url { get; set; }
        /// <summary>
        /// Gets or sets the limit for downloading via the link.
        /// </summary>
        /// <value>
        /// The number of downloads allowed through the link.
        /// </value>
        public int? DownloadLimit { get; set; }
        /// <summary>
        /// Gets or sets the number of times the link has been used for downloading.
        /// </summary>
        /// <value>
        /// The number of times the link has been downloaded.
        /// </value>
        public int DownloadCount { get; set; }
        /// <summary>
        /// The expiration of the link
        /// </summary>
        public string ExpirationValue { get; set; }
        /// <summary>
        /// The link expiration type
        /// </summary>
        public ExpirationTypeEnum ExpirationType { get; set; }
        /// <summary>
        /// Gets or sets the creation stamp.
        /// </summary>
        /// <value>
        /// The creation stamp.
        /// </value>
        public DateTime CreationDate { get; set; }
        /// <summary>
        /// Gets or sets the expiration stamp.
        /// </summary>
        /// <value>
        /// The expiration stamp.
        /// </value>
        public DateTime ExpirationDate { get; set; }
        
        /// <summary>
        /// Gets or sets the creator.
        /// </summary>
        /// <value>
        /// The creator.
        /// </value>
        public UserDto Creator { get; set; }
        
        /// <summary>
        /// The organization ID
        /// </summary>
        public int OrgId { get; set; }
    }
}
