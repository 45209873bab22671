using ValvoVex.DMZ.Application.Contracts.Folders.Acls;

namespace ValvoVex.DMZ.ClassLib.Folders
{
    /// <summary>The rights a folder entry's share permissions (folderuser.Permission) give to the users it is shared with.</summary>
    public class FolderShareRelationshipAclPermissions : IFolderShareAclPermissions
    {
        public FolderShareRelationshipAclPermissions(long bits)
        {
            Notify = SILUtility.BitIsSet(bits, 0);
            ListUsers = SILUtility.BitIsSet(bits, 3);
            ReadFiles = SILUtility.BitIsSet(bits, 20);
            WriteFiles = SILUtility.BitIsSet(bits, 21);
            ListFiles = SILUtility.BitIsSet(bits, 22);
            DeleteFiles = SILUtility.BitIsSet(bits, 23);
        }

        public bool ReadFiles { get; set; }
        public bool WriteFiles { get; set; }
        public bool DeleteFiles { get; set; }
        public bool ListFiles { get; set; }
        public bool Notify { get; set; }
        public bool ListUsers { get; set; }
    }

    /// <summary>The rights of a folder entry's relationship bits (folderuser.Relationship).</summary>
    public class FolderRelationshipAclPermissions : FolderShareRelationshipAclPermissions, IFolderAclPermissions
    {
        public FolderRelationshipAclPermissions(long relationship, long sharePermissions) : base(relationship)
        {
            AddDeleteSubfolders = SILUtility.BitIsSet(relationship, 2);
            Share = SILUtility.BitIsSet(relationship, 24);
            Admin = SILUtility.BitIsSet(relationship, 25);
            SharePermissions = new FolderShareRelationshipAclPermissions(sharePermissions);
        }

        public bool AddDeleteSubfolders { get; set; }
        public bool Share { get; set; }
        public bool Admin { get; set; }
        public IFolderShareAclPermissions SharePermissions { get; set; }
    }
}
