/*
 * Summary public link view that adds the linked file.
 */
using ValvoVex.DMZ.WebApi.Models.Files;

namespace ValvoVex.DMZ.WebApi.Models.PublicLinks
{
    public class SimpleFilePublicLinkModel: SimplePublicLinkModel
    {
        public PublicFileModel File { get; set; }
    }
}
