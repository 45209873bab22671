/*
 * Request to delete a file public link, carrying both a LinkId and the string Id required by
 * IIdRequest<string>.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.PublicLink
{
    public class DeleteFilePublicLinkRequest : IRequest, IIdRequest<string>
    {
        public string LinkId { get; set; }

        public string Id { get; set; }
    }
}
