using System;
using System.Xml.Serialization;
using System.Web.Http;
using ValvoVex.DMZ.Application.Contracts.Folders;

namespace ValvoVex.DMZ.WebApi.Models.Mailboxes
{
    /// <summary>
    /// Mailbox model
    /// </summary>
    public class MailboxModel 
    {
        /// <summary>
        /// Gets or sets id of the Mailbox
        /// </summary>
        public string Id { get; set; }
        /// <summary>
        /// Gets or sets parent id of the Mailbox.
        /// </summary>
        public string ParentId { get; set; }
        /// <summary>
        /// Gets or sets name of the Mailbox.
        /// </summary>
        public string Name { get; set; }
        /// <summary>
        /// Gets or sets time last changed of the Mailbox.
        /// </summary>
        public DateTime LastContentChangeTime { get; set; }
        /// <summary>
        /// Gets or sets type of Mailbox.
        /// </summary>
        public FolderTypeEnum FolderType { get; set; }
        /// <summary>
        /// Gets or sets MailboxPath of the Mailbox.
        /// </summary>
        public string Path { get; set; }
        /// <summary>
        /// Gets or sets is mailbox shared or not.
        /// </summary>
        public bool IsShared { get; set; }
        /// <summary>
        /// Gets or sets count of new Packages in Mailbox.
        /// </summary>
        public int NewPackagesCount { get; set; }
        /// <summary>
        /// Gets or sets count of all Packages in Mailbox.
        /// </summary>
        public int AllPackagesCount { get; set; }
        /// <summary>
        /// Gets or sets OrderIndex (position) of the Mailbox.
        /// </summary>
        public int OrderIndex { get; set; }
        /// <summary>
        /// Gets or sets SystemType of Mailbox.
        /// </summary>
        public int SystemType { get; set; }
        /// <summary>
        /// Gets or sets Mailbox Owner Address.
        /// </summary>
        public string Owner { get; set; }
        /// <summary>
        /// Gets or sets Mailbox Relationship.
        /// </summary>
        public int Relationship { get; set; }
        /// <summary>
        /// Gets or sets Mailbox Owner Login Name.
        /// </summary>
        public string OwnerLoginName { get; set; }
        /// <summary>
        /// Gets or sets Mailbox Owner Real Name.
        /// </summary>
        public string OwnerRealName { get; set; }

    }
}
