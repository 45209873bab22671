using ValvoVex.DMZ.Application.Contracts.Validation;

namespace ValvoVex.DMZ.Application.Contracts.Files
{
    /// <summary>
    /// Request for file moving.
    /// </summary>
    public class FileMoveRequest : FileRequest
    {
        public FileMoveRequest()
        {
        }

        /// <summary>
        /// Does not set Id; the caller must set it separately.
        /// </summary>
        public FileMoveRequest(string destinationFolderId)
        {
            this.DestinationFolderId = destinationFolderId;
        }

        /// <summary>
        /// Gets or sets the destination folder identifier.
        /// </summary>
        /// <value>The destination folder identifier.</value>
        [RequiredValidator(Message = Messages.IncorrectFields)]
        [GuidValidator(Message = Messages.IncorrectFields)]
        public string DestinationFolderId { get; set; }
    }
}
