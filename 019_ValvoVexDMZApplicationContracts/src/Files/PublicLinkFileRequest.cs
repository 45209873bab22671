/*
 * File request that can also carry a PublicLinkId beside the file id.
 */
namespace ValvoVex.DMZ.Application.Contracts.Files
{
    public class PublicLinkFileRequest : FileRequest
    {
        public PublicLinkFileRequest()
        {
        }

        public PublicLinkFileRequest(string id)
            : base(id)
        {
        }

        public string PublicLinkId { get; set; }
    }
}
