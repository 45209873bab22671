using ValvoVex.DMZ.Application.Contracts.Packages;
using ValvoVex.DMZ.Application.Contracts.Packages.Recipient;
using ValvoVex.DMZ.WebApi.Models.Files;

namespace ValvoVex.DMZ.WebApi.Models.Packages
{
    /// <summary>
    /// Input for creating a package. Optional arrays and flags default to null, so leaving them out
    /// can be told apart from sending an empty or false value.
    /// </summary>
    public class CreatePackageRequestModel
    {
        /// <summary>
        /// Backing field for Subject, which needs a custom setter.
        /// </summary>
        private string _subject;

        /// <summary>
        /// Attached Files
        /// (attachment to email:  supplied by a separate file that needs to be uploaded first OR a files uploaded directly to the WebAPI)
        /// </summary>
        public FileIdModel[] Attachments { get; set; } = null;

        /// <summary>
        /// Gets or sets the contents of the Message Body.  
        /// </summary>
        public string Body { get; set; }

        /// <summary>
        /// Delivery receipt request. 0x0 = Disabled, 0x1 = Enabled.  
        /// </summary>
        public bool? DeliveryReceipts { get; set; } = null;

        /// <summary>
        /// The number of hours that the package will be maintained once it is finalized.
        /// When it reaches [hours >= this], the entire package will be removed.
        /// </summary>
        public int ExpirationHours { get; set; } = 0;

        /// <summary>
        /// Maximum download count for each file included in the package
        /// </summary>
        public int MaxAttachDownloads { get; set; } = 0;

        /// <summary>
        /// 0, 1, or 2, indicatring NoReply option.
        /// </summary>
        public NoReplyEnum NoReply { get; set; } = 0;

        /// <summary>
        /// An array of recipients (internal/external users and invitations) associated with this package.
        /// </summary>
        public Recipient[] Recipients { get; set; } = null;

        /// <summary>
        /// A list of string email addresses, indicating who should be directly recieving this email.
        /// To add users who are internal users, use the 'Recipients' parameter
        /// </summary>
        public string[] RecipToList { get; set; } = null;

        /// <summary>
        /// A list of string email addresses, indicating who should be CC'ed on this email.
        /// To add users who are internal users, use the 'Recipients' parameter
        /// </summary>
        public string[] RecipCCList { get; set; } = null;

        /// <summary>
        /// A list of string email addresses, indicating who should be BCC'ed on this email.
        /// To add users who are internal users, use the 'Recipients' parameter
        /// </summary>
        public string[] RecipBCCList { get; set; } = null;

        /// <summary>
        /// A bit mask, intended to determine the caller (which kind of package). 
        /// </summary>
        public PackageType Type { get; set; }

        /// <summary>
        /// A bit mask to say how the package was created
        /// </summary>
        public ComposerPackageType ComposerType { get; set; }

        /// <summary>
        /// Gets or sets the Subject Line of the Message Header. 
        /// This does not include any Invitation rules for external users who must sign up.
        /// If blank, it validates to '' (empty string).
        /// </summary>
        public string Subject
        {
            get { return this._subject; }
            // Removes every CR and LF so the subject stays on one line. For example,
            // "Q3\r\nReport" becomes "Q3Report". Null is stored as null.
            set { this._subject = value != null ? value.Replace("\r", string.Empty).Replace("\n", string.Empty) : value; }
        }

        /// <summary>
        /// Gets or sets the identifier of the package associated with this ID3T package.
        /// A ReplyCounter value of '0' will be increased for all previous Replies.
        /// This does not include any Invitation rules for external users who must sign up.
        /// If blank, it validates to '' (empty string).
        /// </summary>
        public string ParentId { get; set; }

        /// <summary>
        /// Gets or sets whether the body content is message secure
        /// </summary>
        public bool? IsSecureBody { get; set; } = null;

        /// <summary>
        /// Specify id of the package this package should be based on
        /// (all attachments will be linked to this package and any values
        /// that are not defined (i.e. not provided) will be based on this package).
        /// Optional property.
        /// Note that values of "Attachments" and "ParentId" properties
        /// (if provided) will override "DerivativeId". If you need to create
        /// transmit (forward) package  use "Attachments" property of this
        /// class instance to provide the list of files to be included with
        /// a new package.
        /// In case of incorrect DerivativeId value call will throw exception.
        /// </summary>
        public string DerivativeId { get; set; }

        /// <summary>
        /// Gets or sets the Package Classification Id
        /// If blank, it will be the default
        /// </summary>
        public int? PackageClassificationTypeId { get; set; }
    }
}
