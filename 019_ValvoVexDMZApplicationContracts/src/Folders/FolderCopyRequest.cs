/*
 * Names the folder to copy through the inherited Id, and the folder that receives the copy.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class FolderCopyRequest : FolderRequest
    {
        public FolderCopyRequest()
        {
        }

        /// <summary>
        /// Sets only the destination, so the inherited Id stays 0 until it is assigned.
        /// </summary>
        public FolderCopyRequest(int destinationFolderId)
        {
            DestinationFolderId = destinationFolderId;
        }

        public int DestinationFolderId { get; set; }
    }
}
