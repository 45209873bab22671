/*
 * Create-public-link request for a single file, selected by FileId.
 */
namespace ValvoVex.DMZ.Application.Contracts.PublicLink
{
    public class CreateFilePublicLinkRequest : CreatePublicLinkRequest
    {
        public string FileId { get; set; }
    }
}
