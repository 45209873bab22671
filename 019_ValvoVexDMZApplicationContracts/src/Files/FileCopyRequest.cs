/*
 * Request to copy the file given by the inherited Id into another folder.
 */
using ValvoVex.DMZ.Application.Contracts.Validation;

namespace ValvoVex.DMZ.Application.Contracts.Files
{
    public class FileCopyRequest : FileRequest
    {
        public FileCopyRequest()
        {
        }

        public FileCopyRequest(string destinationFolderId)
        {
            this.DestinationFolderId = destinationFolderId;
        }

        /// <summary>
        /// DestinationFolderId must pass both the required check and the GUID check.
        /// </summary>
        [RequiredValidator(Message = Messages.IncorrectFields)]
        [GuidValidator(Message = Messages.IncorrectFields)]
        public string DestinationFolderId { get; set; }
    }
}
