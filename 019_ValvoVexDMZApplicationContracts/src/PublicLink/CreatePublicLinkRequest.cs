/*
 * Shared create-public-link input: an optional download limit plus an expiration value and type,
 * inherited by concrete link requests.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.PublicLink
{
    public abstract class CreatePublicLinkRequest : IRequest
    {
        public int? DownloadLimit { get; set; }
        public string ExpirationValue { get; set; }
        public ExpirationTypeEnum ExpirationType { get; set; }
    }
}
