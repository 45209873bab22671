using ValvoVex.DMZ.Application.Contracts.Folders;

namespace ValvoVex.DMZ.Application.Contracts.Mailboxes
{
    /// <summary>
    /// Represents a single user's mailbox
    /// </summary>
    public class MailboxDto : FolderDto
    {
        /// <summary>
        /// Gets or sets the new packages count.
        /// </summary>
        /// <value>
        /// The new packages count.
        /// </value>
        public int NewPackagesCount { get; set; }
        /// <summary>
        /// Gets or sets the all packages count.
        /// </summary>
        /// <value>
        /// The all packages count.
        /// </value>
        public int AllPackagesCount { get; set; }
        /// <summary>
        /// Gets or sets the order index.
        /// </summary>
        /// <value>
        /// The order index.
        /// </value>
        public int OrderIndex { get; set; }

        /// <summary>
        /// Gets or sets the relationship.
        /// </summary>
        /// <value>
        /// The relationship.
        /// </value>
        public int Relationship { get; set; }
        /// <summary>
        /// Holds the owner's login name and real name, which are set separately from the folder
        /// data it inherits.
        /// </summary>
        public string OwnerLoginName { get; set; }
        public string OwnerRealName { get; set; }
    }
}
