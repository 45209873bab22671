/*
 * Public link data extended with the FileDto of the linked file.
 */
using ValvoVex.DMZ.Application.Contracts.Files;

namespace ValvoVex.DMZ.Application.Contracts.PublicLink
{
    public class FilePublicLinkDto : PublicLinkDto
    {
        public FileDto File { get; set; }
    }
}
