/*
 * Partial update of a folder's file masks. A null Rule or null Masks leaves that part alone, and
 * HasFieldsToUpdate is false only when both are null. An empty Masks array still counts as a
 * change, and ApplyToSubfolders alone does not.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class UpdateFolderFileMasksRequest : FolderRequest, IUpdateRequest
    {
        public FileMaskMatchingRuleEnum? Rule { get; set; }
        public string[] Masks { get; set; }
        public bool ApplyToSubfolders { get; set; }

        public bool ShouldChangeRule()
        {
            return Rule.HasValue;
        }

        public bool ShouldChangeMasks()
        {
            return Masks != null;
        }

        public bool HasFieldsToUpdate()
        {
            return ShouldChangeRule() || ShouldChangeMasks();
        }
    }
}
