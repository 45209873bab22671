/*
 * Folder path with the single part CHECKPOINTS_FOLDER_NAME, that is "Checkpoints".
 */
namespace ValvoVex.DMZ.Application.Contracts.FileSystem
{
    public class CheckpointsFolder : FolderPath
    {
        public CheckpointsFolder()
            : base(new[] { CHECKPOINTS_FOLDER_NAME })
        {
        }
    }
}
