/*
 * Names the folder to move through the inherited Id, and the folder that receives it.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class FolderMoveRequest : FolderRequest
    {
        public FolderMoveRequest()
        {
        }

        /// <summary>
        /// Sets only the destination, so the inherited Id stays 0 until it is assigned.
        /// </summary>
        public FolderMoveRequest(int destinationFolderId)
        {
            DestinationFolderId = destinationFolderId;
        }

        public int DestinationFolderId { get; set; }
    }
}
