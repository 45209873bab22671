/*
 * Converts between an access entry and a single string id by putting "user!" or "group!" in front
 * of the entry's own id, and parses such strings back; for example, a User entry with Id "bob"
 * becomes "user!bob", which parses back to User and "bob".
 */
using System;
using ValvoVex.DMZ.Application.Contracts.Folders;

namespace ValvoVex.DMZ.Application.Folders
{
    public class FolderAclsIdManager : IFolderAclsIdManager
    {
        private const string USER_ACLS_PREFIX = "user!";
        private const string GROUP_ACLS_PREFIX = "group!";
        public string GetNewId(FolderAclEntry folderAclEntry)
        {
            // Any type other than User, including None, gets the group prefix.
            return (folderAclEntry.Type == FolderAclEntryTypeEnum.User ? USER_ACLS_PREFIX : GROUP_ACLS_PREFIX) + folderAclEntry.Id;
        }

        public FolderAclEntry ParseId(string id)
        {
            var result = new FolderAclEntry();
            if (id.StartsWith(USER_ACLS_PREFIX))
            {
                result.Type = FolderAclEntryTypeEnum.User;
                result.Id = id.Replace(USER_ACLS_PREFIX, "");
            }
            else if (id.StartsWith(GROUP_ACLS_PREFIX))
            {
                result.Type = FolderAclEntryTypeEnum.Group;
                result.Id = id.Replace(GROUP_ACLS_PREFIX, "");
            }
            else
            {
                // Unprefixed strings come back as None with the text unchanged, and the handlers
                // reject that as invalid.
                result.Type = FolderAclEntryTypeEnum.None;
                result.Id = id;
            }
            return result;
        }
    }
}
