using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.Packages
{
    /// <summary>
    /// Request that converts a file into a package attachment
    /// </summary>
    public class FileAsAttachmentRequest : IRequest
    {
        /// <summary>
        /// The parameterless constructor lets serializers build the request and then fill in its
        /// properties.
        /// </summary>
        public FileAsAttachmentRequest() { }
        /// <summary>
        /// The argument is the id of the existing file to be turned into an attachment.
        /// </summary>
        public FileAsAttachmentRequest(string id)
        {
            SourceFileId = id;
        }

        /// <summary>
        /// Source fileid
        /// </summary>
        public string SourceFileId { get; set; }
    }
}
