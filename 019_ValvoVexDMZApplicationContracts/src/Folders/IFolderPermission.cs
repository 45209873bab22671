/*
 * Read-only set of nine capability flags for a folder, covering subfolders, settings, deletion,
 * file access and sharing; the interface exposes no setters.
 */
namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public interface IFolderPermission
    {
        bool CanListSubfolders { get; }

        bool CanAddSubfolders { get; }

        bool CanChangeSettings { get; }

        bool CanDelete { get; }

        bool CanListFiles { get; }

        bool CanReadFiles { get; }

        bool CanWriteFiles { get; }

        bool CanDeleteFiles { get; }

        bool CanShare { get; }
    }
}
