using ValvoVex.DMZ.Application.Contracts.PublicLink;

namespace ValvoVex.DMZ.WebApi.Models.PublicLinks
{
    /// <summary>
    /// Shared input for creating a public link. ExpirationValue is read according to
    /// ExpirationType.
    /// </summary>
    public abstract class CreatePublicLinkModel
    {
        /// <summary>
        /// Cannot exceed system-enforced limit. If ValvoVex DMZ Express, this setting is ignored.
        /// </summary>
        public int? DownloadLimit { get; set; }

        /// <summary>
        /// Optional download Expiration value, which depends on an associated ExpirationType.
        /// If this value is specified with an incompatible Type, an exception will be thrown.
        /// If this value does not meet restrictions, an exception will be thrown.
        /// DateUTC --> "2015-03-23 06:43:49 PM"
        /// Relative --> "7" (also relies on the unit [D(ays), H(ours), M(onths)] defaulting to Days if not specified)
        /// Unlimited --> "" (or null)
        /// </summary>
        public string ExpirationValue { get; set; }

        /// <summary>
        /// Indicates whether the download expiration value is absolute or relative.
        /// </summary>
        public ExpirationTypeEnum ExpirationType { get; set; }
    }
}
