/*
 * Request naming a file by Id and one of its public links by FilePublicLinkId. Through IIdRequest,
 * only the file Id is exposed.
 */
namespace ValvoVex.DMZ.Application.Contracts.PublicLink
{
    public class GetFilePublicLinkDetailsRequest : Request.IIdRequest<string>
    {
        public GetFilePublicLinkDetailsRequest() { }
        public GetFilePublicLinkDetailsRequest(string id, string filePublicLinkId)
        {
            Id = id;
            FilePublicLinkId = filePublicLinkId;
        }

        /// <summary>
        /// File id
        /// </summary>
        public string Id { get; set; }

        /// <summary>
        /// Link id
        /// </summary>
        public string FilePublicLinkId { get; set; }

    }

}
