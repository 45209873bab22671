namespace ValvoVex.DMZ.Application.Contracts.Packages
{
    /// <summary>
    /// Request that supports the retrieval of an attachment
    /// </summary>
    public class AttachmentRequest : Request.IIdRequest<string>
    {
        /// <summary>
        /// The parameterless constructor lets serializers build the request and then fill in its
        /// properties.
        /// </summary>
        public AttachmentRequest() { }
        /// <summary>
        /// Sets the file id of the attachment to fetch. The value is not validated here.
        /// </summary>
        public AttachmentRequest(string id)
        {
            Id = id;
        }

        /// <summary>
        /// ID of the file as found in files.fileid
        /// </summary>
        public string Id { get; set; }
    }
}
