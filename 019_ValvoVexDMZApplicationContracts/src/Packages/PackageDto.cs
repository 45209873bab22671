using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Packages.Recipient;
using ValvoVex.DMZ.Application.Contracts.Users;
using System;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contracts.Packages
{
    /// <summary>
    /// A package from the package area
    /// </summary>
    public class PackageDto
    {
        /// <summary>
        /// Gets or sets a value indicating whether [body is secure].
        /// </summary>
        /// <value>
        /// <c>true</c> if [body is secure]; otherwise, <c>false</c>.
        /// </value>
        public bool IsSecureBody { get; set; }
        /// <summary>
        /// Gets or sets a value indicating whether this <see cref="PackageDto"/> is recalled.
        /// </summary>
        /// <value>
        ///   <c>true</c> if recalled; otherwise, <c>false</c>.
        /// </value>
        public bool Recalled { get; set; }
        /// <summary>
        /// Gets or sets a value indicating whether this instance is new.
        /// </summary>
        /// <value>
        ///   <c>true</c> if this instance is new; otherwise, <c>false</c>.
        /// </value>
        public bool IsNew { get; set; }
        /// <summary>
        /// Gets or sets the attachments.
        /// </summary>
        /// <value>
        /// The attachments.
        /// </value>
        public List<FileDto> Attachments { get; set; }
        /// <summary>
        /// Gets or sets the body.
        /// </summary>
        /// <value>
        /// The body.
        /// </value>
        public string Body { get; set; }
        /// <summary>
        /// Gets or sets a value indicating whether [delivery receipts].
        /// </summary>
        /// <value>
        /// <c>true</c> if [delivery receipts]; otherwise, <c>false</c>.
        /// </value>
        public bool DeliveryReceipts { get; set; }
        /// <summary>
        /// Gets or sets the expiration hours.
        /// </summary>
        /// <value>
        /// The expiration hours.
        /// </value>
        public int ExpirationHours { get; set; }
        /// <summary>
        /// Gets or sets the identifier.
        /// </summary>
        /// <value>
        /// The identifier.
        /// </value>
        public int? Id { get; set; }
        /// <summary>
        /// Gets or sets the max attach downloads.
        /// </summary>
        /// <value>
        /// The max attach downloads.
        /// </value>
        public int MaxAttachDownloads { get; set; }
        /// <summary>
        /// Gets or sets the recipients.
        /// </summary>
        /// <value>
        /// The recipients.
        /// </value>
        public List<Recipient.Recipient> Recipients { get; set; }
        /// <summary>
        /// Holds plain strings alongside the structured Recipients list, and nothing here keeps the
        /// two in step.
        /// </summary>
        public List<string> ToRecipients { get; set; }
        /// <summary>
        /// Gets or sets the send stamp.
        /// </summary>
        /// <value>
        /// The send stamp.
        /// </value>
        public DateTime SendStamp { get; set; }
        /// <summary>
        /// Gets or sets the <see cref="Type"/> of the package.
        /// </summary>
        /// <value>
        /// The type.
        /// </value>
        public PackageType Type { get; set; }
        /// <summary>
        /// Gets or sets the type of the composer.
        /// </summary>
        /// <value>
        /// The type of the composer.
        /// </value>
        public ComposerPackageType ComposerType { get; set; }
        /// <summary>
        /// Gets or sets the subject.
        /// </summary>
        /// <value>
        /// The subject.
        /// </value>
        public string Subject { get; set; }
        /// <summary>
        /// Gets or sets the parent identifier.
        /// </summary>
        /// <value>
        /// The parent identifier.
        /// </value>
        public string ParentId { get; set; }
        /// <summary>
        /// Gets or sets the mailbox identifier.
        /// </summary>
        /// <value>
        /// The mailbox identifier.
        /// </value>
        public string MailboxId { get; set; }
        /// <summary>
        /// Gets or sets the DLP violation (if applicable).
        /// </summary>
        /// <value>
        /// The DLP violation.
        /// </value>
        public string DLPViolation { get; set; }
        /// <summary>
        /// Gets or sets the DLP Blocked.
        /// </summary>
        /// <value>
        ///   <c>true</c> if [DLP blocked]; otherwise, <c>false</c>.
        /// </value>
        public bool DLPBlocked { get; set; }
        /// <summary>
        /// Gets or sets the no reply status.
        /// </summary>
        /// <value>
        /// The no reply status.
        /// </value>
        public NoReplyEnum NoReply { get; set; }
        /// <summary>
        /// Gets or sets the sender.
        /// </summary>
        /// <value>
        /// The sender.
        /// </value>
        public UserDto Sender { get; set; }
        /// <summary>
        /// Gets or sets the classification type
        /// </summary>
        public PackageClassificationType PackageClassificationType { get; set; }
    }
}
