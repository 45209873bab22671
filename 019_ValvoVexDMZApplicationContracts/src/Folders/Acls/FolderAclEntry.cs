/*
 * One row of a folder's access list: the entity it covers and its display data, its permission
 * level, and flags for whether it is implicit, a home-folder user, editable or deletable.
 */
using ValvoVex.DMZ.Application.Contracts.Users.Enum;

namespace ValvoVex.DMZ.Application.Contracts.Folders.Acls
{
    public class FolderAclEntry
    {
        public FolderAclEntryTypeEnum Type { get; set; }

        public string Id { get; set; }

        public string EntryId { get; set; }

        public string Name { get; set; }

        public bool OverrideFlag { get; set; }

        public string LoginName { get; set; }

        public string Status { get; set; }

        public UserPermissionType UserPermission { get; set; }

        public bool Implicit { get; set; }

        public bool IsHomeFolderUser { get; set; }

        public bool IsEditable { get; set; }

        public bool IsDeletable { get; set; }

        public string Relationship { get; set; }

        public string AllowedSharingRelationships { get; set; }

        /// <summary>
        /// Held through the IFolderAclPermissions interface, so any implementation can be stored
        /// here.
        /// </summary>
        public IFolderAclPermissions Permissions { get; set; }
    }
}
