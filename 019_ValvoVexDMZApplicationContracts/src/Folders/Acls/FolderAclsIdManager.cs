/*
 * Converts between FolderAclEntry objects and string ids in both directions, and names how an ACL
 * relates to inherited entries.
 */
using ValvoVex.DMZ.Application.Contracts.Folders;

namespace ValvoVex.DMZ.Application.Contracts.Folders.Acls
{
    [Newtonsoft.Json.JsonConverter(typeof(Common.JoinedNamesEnumConverter))]
    public enum OverrideBehaviourType
    {
        /// <summary>
        /// AddToInherited is 0, the default; Overwrite is an alias for OverrideInherited (1).
        /// </summary>
        AddToInherited,
        OverrideInherited,

        // Names other parts use for the same values.
        Overwrite = OverrideInherited
    }

    public interface IFolderAclsIdManager
    {
        string GetNewId(FolderAclEntry folderAclEntry);

        FolderAclEntry ParseId(string id);
    }
}
