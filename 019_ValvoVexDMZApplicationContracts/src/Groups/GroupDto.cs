/*
 * Flat snapshot of one group: identity and description, administration and permission settings
 * held as ints, size limits as longs, MOTD text with an optional stamp, plus MembersCount and a
 * Relationship value from GroupUserRelationshipEnum.
 */
using ValvoVex.DMZ.Application.Contracts.Users.Enum;

namespace ValvoVex.DMZ.Application.Contracts.Groups
{
    public class GroupDto
    {
        /// <summary>
        /// A long here, while GroupAddMemberRequest and GroupRemoveMemberRequest name groups by a
        /// string Id, so callers must convert between the two.
        /// </summary>
        public long ID { get; set; }
        public string Name { get; set; }
        public int InstID { get; set; }
        public string Description { get; set; }
        public int AdminFolderAccess { get; set; }
        public int AdminTempUserAccess { get; set; }
        public int AllowAttachments { get; set; }
        public int CanCreateTempUsers { get; set; }
        public long MaxAttachSize { get; set; }
        public long MaxMemberQuota { get; set; }
        public int TempUsersInAddrBookExpansion { get; set; }
        public string DisplayProfile { get; set; }
        public int AdminMemberAccess { get; set; }
        public int AdminMembershipAccess { get; set; }
        public int AdminMemberPasswordAccess { get; set; }
        public int AdminFolderRelationship { get; set; }
        public string MOTD { get; set; }
        public string MOTDRealName { get; set; }
        /// <summary>
        /// The only nullable field, so readers must handle a missing stamp.
        /// </summary>
        public System.DateTime? MOTDStamp { get; set; }
        public int AllowSelfAddressBooks { get; set; }
        public int AdminMOTDLogoAccess { get; set; }
        public int GroupAdminDisplayProfile { get; set; }
        public long MaxMsgQuotaSize { get; set; }
        public int AllowMessaging { get; set; }
        public int AllowSendToUnregRecip { get; set; }

        public int MembersCount { get; set; }
        public GroupUserRelationshipEnum Relationship { get; set; }
    }
}
