/*
 * Turns one long relationship value into get-only flags for folder and file operations. The
 * constructor computes every flag once with SILUtility.BitIsSet and a fixed long per flag, so an
 * instance never changes after creation.
 */
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Folders
{
    public class SilFolderPermission : IFolderPermission
    {
        public SilFolderPermission(long relationship)
        {
            // The second argument of each call selects the flag's bit; changing one of these
            // values changes which permission that flag reports.
            CanListSubfolders = SILUtility.BitIsSet(relationship, 1L);
            CanAddSubfolders = SILUtility.BitIsSet(relationship, 2L);
            CanChangeSettings = SILUtility.BitIsSet(relationship, 13L);
            CanDelete = SILUtility.BitIsSet(relationship, 11L);
            CanListFiles = SILUtility.BitIsSet(relationship, 22L);
            CanReadFiles = SILUtility.BitIsSet(relationship, 20L);
            CanWriteFiles = SILUtility.BitIsSet(relationship, 21L);
            CanDeleteFiles = SILUtility.BitIsSet(relationship, 23L);
            CanShare = SILUtility.BitIsSet(relationship, 24L);
        }

        public bool CanListSubfolders { get; }
        public bool CanAddSubfolders { get; }
        public bool CanChangeSettings { get; }
        public bool CanDelete { get; }

        public bool CanListFiles { get; }
        public bool CanReadFiles { get; }
        public bool CanWriteFiles { get; }
        public bool CanDeleteFiles { get; }

        public bool CanShare { get; }
    }
}
