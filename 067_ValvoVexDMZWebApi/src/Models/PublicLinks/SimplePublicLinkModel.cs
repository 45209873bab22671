/*
 * Base public link fields shared by the summary and detailed views.
 */
using System;
using ValvoVex.DMZ.WebApi.Models.Users;

namespace ValvoVex.DMZ.WebApi.Models.PublicLinks
{
    public abstract class SimplePublicLinkModel
    {
        public string Id { get; set; }

        public string Url { get; set; }

        /// <summary>
        /// Nullable, so a link can have no download limit while DownloadCount is always set.
        /// </summary>
        public int? DownloadLimit { get; set; }
        public int DownloadCount { get; set; }
        public DateTime CreationDate { get; set; }
        public DateTime ExpirationDate { get; set; }
        public SimpleUserModel Creator { get; set; }
    }
}
