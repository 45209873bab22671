using ValvoVex.DMZ.Application.Contracts.Folders.Acls;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.ClassLib.Folders;

namespace ValvoVex.DMZ.Application.Folders
{
    public static class FolderExtensions
    {
        // this method tells whether any of the members in the IFolderShareAclPermissions have a value of true
        // the idea is that if the user gives a share relationship to another entity and they don't give the
        // share relationship any defined permissions, and/or they don't check the "share folder" checkbox
        // then we want to key off this method and the isShared property to automatically "share the folder"
        // with all permissions

        public static bool AtLeastOneTrue(this IFolderShareAclPermissions permissions)
        {
            // Short-circuits on the first granted option. An object with every option false
            // returns false.
            return permissions.DeleteFiles
                   || permissions.ListFiles
                   || permissions.Notify
                   || permissions.ReadFiles
                   || permissions.WriteFiles
                   || permissions.ListUsers;
        }

        // this method sets all permissions to the value passed in
        public static void SetAllOptions(this IFolderShareAclPermissions permissions, bool value)
        {
            permissions.DeleteFiles = value;
            permissions.ListFiles = value;
            permissions.Notify = value;
            permissions.ReadFiles = value;
            permissions.WriteFiles = value;
            permissions.ListUsers = value;
        }

        private static void NormalizeSharePermissions(this IFolderAclPermissions permissions)
        {
            // need to create the object, because we aren't doing it in IFolderAclPermissions like before
            permissions.SharePermissions = permissions.SharePermissions ??
                                           new FolderShareRelationshipAclPermissions(0);

            // save us typing
            var sharePermissions = permissions.SharePermissions;

            // Share is on but no share option was chosen, so all share options are granted rather
            // than sharing with nothing.
            if (permissions.Share)
            {
                // if every share perm is false, then set them all to true
                if (!sharePermissions.AtLeastOneTrue())
                {
                    sharePermissions.SetAllOptions(true);
                }
            }
            else
            {
                // if anything in share options is explicitly set to true, then set share to true
                if (sharePermissions.AtLeastOneTrue())
                {
                    // Any granted share option implies sharing, so Share is switched on and bit 24
                    // is set in GetPermissions.
                    permissions.Share = true;
                }
            }
        }

        public static int GetPermissions(this IFolderAclPermissions permissions)
        {
            // Normalizing first matters: it can flip Share on or fill in all share options, and
            // both change the bits set below. This also mutates the caller's object, including
            // creating SharePermissions when it is null.
            NormalizeSharePermissions(permissions);

            long value = 0;

            value = permissions.AddDeleteSubfolders ? SILUtility.BitsAdd(value, 2) : value;
            value = permissions.Admin ? SILUtility.BitsAdd(value, 25) : value;
            value = permissions.DeleteFiles ? SILUtility.BitsAdd(value, 23) : value;
            value = permissions.ListFiles ? SILUtility.BitsAdd(value, 22) : value;
            value = permissions.Notify ? SILUtility.BitsAdd(value, 0) : value;
            value = permissions.ReadFiles ? SILUtility.BitsAdd(value, 20) : value;
            value = permissions.Share ? SILUtility.BitsAdd(value, 24) : value;
            value = permissions.WriteFiles ? SILUtility.BitsAdd(value, 21) : value;
            value = permissions.ListUsers ? SILUtility.BitsAdd(value, 3) : value;

            // The highest bit used is 25, so the value always fits in an int.
            return (int) value;
        }

        public static int GetSharePermissions(this IFolderAclPermissions permissions)
        {
            // Normalizing here guarantees SharePermissions is non-null before it is read, and with
            // Share on and nothing chosen the mask gets all six bits.
            NormalizeSharePermissions(permissions);

            // we need to build up permissions for share share permissions, actually there are only
            // very limited bit options allowed for folder shares

            long value = 0;

            var folderShareAclPermissions = permissions.SharePermissions;

            // Only the six share options are mapped, using the same bit positions as the matching
            // folder options. Admin, Share and AddDeleteSubfolders never appear in this mask.
            value = folderShareAclPermissions.DeleteFiles ? SILUtility.BitsAdd(value, 23) : value;
            value = folderShareAclPermissions.ListFiles ? SILUtility.BitsAdd(value, 22) : value;
            value = folderShareAclPermissions.Notify ? SILUtility.BitsAdd(value, 0) : value;
            value = folderShareAclPermissions.ReadFiles ? SILUtility.BitsAdd(value, 20) : value;
            value = folderShareAclPermissions.WriteFiles ? SILUtility.BitsAdd(value, 21) : value;
            value = folderShareAclPermissions.ListUsers ? SILUtility.BitsAdd(value, 3) : value;

            return (int) value;
        }
    }
}
