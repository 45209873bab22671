/*
 * Applies one settings request to a folder and, when asked, to its subfolders. UpdateFolder looks
 * the folder up and starts StartUpdating. StartUpdating calls the subclass's DoUpdate, then
 * recurses depth-first into each listed subfolder and stops at the first false. Subclasses
 * implement only DoUpdate.
 */
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Folders.Settings
{
    public abstract class BaseUpdateFolderSettingsHandler<T>
    {
        private readonly IFolderEngine _folderEngine;

        protected BaseUpdateFolderSettingsHandler(IFolderEngine folderEngine)
        {
            _folderEngine = folderEngine;
        }

        protected bool UpdateFolder(int folderId, T request, bool applyToSubfolders)
        {
            var folder = _folderEngine.FolderGetDetails(folderId);
            // A folder the engine can't find returns false before any DoUpdate runs; the starting
            // folder gets an empty path hash.
            return folder != null && StartUpdating(folder.ID, string.Empty, request, applyToSubfolders);
        }

        private bool StartUpdating(int folderId, string folderPathHash, T request, bool applyToSubfolders)
        {
            var updated = DoUpdate(folderId, folderPathHash, request);

            if (updated && applyToSubfolders)
            {
                var subfolders = _folderEngine.SubFolderListSummary(folderId, -1, 0, null, "", true);
                if (subfolders != null && subfolders.Count > 0)
                {
                    foreach (var subfolder in subfolders)
                    {
                        // Each recursive call passes true, so every subfolder's own subfolders are
                        // listed and updated too; a false here ends the loop and is returned
                        // upward.
                        updated = StartUpdating(subfolder.ID, subfolder.PathHash, request, true);
                        if (!updated)
                            break;
                    }
                }
            }
            return updated;
        }

        protected abstract bool DoUpdate(int folderId, string folderPathHash, T message);
    }
}
