/*
 * Converts folder access entries to and from string ids that carry the entry's kind as a prefix.
 * GetNewId puts "user!", "home!" or "group!" in front of the entry's Id. ParseId strips a
 * recognized prefix to recover the bare Id and the entry type, so handlers can hand out one id and
 * accept it back later.
 */
using ValvoVex.DMZ.Application.Contracts.Folders.Acls;
using ValvoVex.DMZ.Application.Contracts.Folders;

namespace ValvoVex.DMZ.Application.Folders.Acls
{
    public class FolderAclsIdManager : IFolderAclsIdManager
    {
        private const string USER_ACLS_PREFIX = "user!";
        private const string GROUP_ACLS_PREFIX = "group!";
        private const string HOME_ACLS_PREFIX = "home!";

        public string GetNewId(FolderAclEntry folderAclEntry)
        {
            // Entries without an Id get an empty string rather than a prefix with nothing after
            // it.
            if (string.IsNullOrEmpty(folderAclEntry.Id))
            {
                return "";
            }

            if(folderAclEntry.Type == FolderAclEntryTypeEnum.User)
            {
                // The home prefix is used only when a user entry is both a home-folder user and
                // implicit: Id "42" gives "home!42" in that case and "user!42" otherwise.
                return (folderAclEntry.IsHomeFolderUser && folderAclEntry.Implicit ? HOME_ACLS_PREFIX : USER_ACLS_PREFIX) + folderAclEntry.Id;
            }

            return GROUP_ACLS_PREFIX + folderAclEntry.Id;
        }

        public FolderAclEntry ParseId(string id)
        {
            var folderAclEntry = new FolderAclEntry();

            if (id.StartsWith(USER_ACLS_PREFIX))
            {
                folderAclEntry.Type = FolderAclEntryTypeEnum.User;
                folderAclEntry.Id = id.Replace(USER_ACLS_PREFIX, "");
            }
            else if (id.StartsWith(HOME_ACLS_PREFIX))
            {
                // Home ids parse back as plain users, so the home distinction is not recovered
                // from the id.
                folderAclEntry.Type = FolderAclEntryTypeEnum.User;
                folderAclEntry.Id = id.Replace(HOME_ACLS_PREFIX, "");
            }
            else if (id.StartsWith(GROUP_ACLS_PREFIX))
            {
                folderAclEntry.Type = FolderAclEntryTypeEnum.Group;
                folderAclEntry.Id = id.Replace(GROUP_ACLS_PREFIX, "");
            }
            else
            {
                // Text with no known prefix keeps its full value and is marked Undefined, which
                // the handlers treat as invalid.
                folderAclEntry.Type = FolderAclEntryTypeEnum.Undefined;
                folderAclEntry.Id = id;
            }

            return folderAclEntry;
        }
    }
}
