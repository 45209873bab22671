/*
 * Body for copying or moving a file, giving only the destination folder id.
 */
namespace ValvoVex.DMZ.WebApi.Models.Files
{
    public class FileCopyMoveModel
    {
        public string DestinationFolderId { get; set; }
    }
}
