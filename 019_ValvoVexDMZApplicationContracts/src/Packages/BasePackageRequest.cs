using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Packages.Recipient;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contracts.Packages
{
    /// <summary>
    /// Package area request
    /// </summary>
    public abstract class BasePackageRequest : IRequest
    {
        /// <summary>
        /// Gets or sets the ids of the files attached to the package
        /// </summary>
        public List<string> Attachments { get; set; }
        /// <summary>
        /// Gets or sets the body.
        /// </summary>
        /// <value>
        /// The body.
        /// </value>
        public string Body { get; set; }
        /// <summary>
        /// Gets or sets a value indicating whether [allow delivery receipts].
        /// </summary>
        /// <value>
        /// <c>true</c> if [allow delivery receipts]; otherwise, <c>false</c>.
        /// </value>
        public bool? DeliveryReceipts { get; set; }
        /// <summary>
        /// Gets or sets the expiration hours.
        /// </summary>
        /// <value>
        /// The expiration hours.
        /// </value>
        public int ExpirationHours { get; set; }
        /// <summary>
        /// Gets or sets the max files allowed to be downloaded.
        /// </summary>
        /// <value>
        /// The max files allowed to be downloaded.
        /// </value>
        public int MaxAttachDownloads { get; set; }
        /// <summary>
        /// Gets or sets a value indicating whether [no reply].
        /// </summary>
        /// <value>
        /// <c>true</c> if [no reply]; otherwise, <c>false</c>.
        /// </value>
        public NoReplyEnum NoReply { get; set; }
        /// <summary>
        /// Gets or sets a collection of <see cref="Recipient"/>. Includes receipients from the 'to', 'cc' and 'bcc' fields.
        /// </summary>
        /// <value>
        /// The recipients.
        /// </value>
        public List<Recipient.Recipient> Recipients { get; set; }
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
        /// Gets or sets if the Body is secure.
        /// </summary>
        /// <value>
        /// <c>true</c> if the body is secure; otherwise, <c>false</c>.
        /// </value>
        public bool? IsSecureBody { get; set; }
        /// <summary>
        /// Gets or sets the derivative identifier.
        /// </summary>
        /// <value>
        /// The derivative identifier.
        /// </value>
        public string DerivativeId { get; set; }
        /// <summary>
        /// Gets or sets the ID of the classification type
        /// for this package
        /// </summary>
        public int? PackageClassificationTypeId { get; set; }

        /// <summary>
        /// Gets the attachments as a comma separated string; empty for request packages.
        /// </summary>
        /// <returns></returns>
        public string GetAttachmentsString()
        {
            // Replaces a null Attachments with an empty list as a side effect, so any later reader
            // of the property sees an empty list, not null.
            if (Attachments == null) Attachments = new List<string>();

            // Request packages carry no attachments, so the result is an empty string even when
            // ids were supplied.
            if (ComposerType == ComposerPackageType.Request) return "";

            // Joins the ids with no spaces and no escaping. For example ["a","b"] gives "a,b", so
            // an id that contains a comma would be split apart downstream.
            return string.Join(",", Attachments);
        }
    }
}
