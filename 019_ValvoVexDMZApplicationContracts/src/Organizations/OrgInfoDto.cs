using System;

namespace ValvoVex.DMZ.Application.Contracts.Organizations
{
    /// <summary>
    /// A profile for an organization
    /// </summary>
    public class OrgInfoDto
    {
        /// <summary>
        /// Gets or sets the identifier.
        /// </summary>
        /// <value>
        /// The identifier.
        /// </value>
        public int Id { get; set; }
        /// <summary>
        /// Gets or sets the name.
        /// </summary>
        /// <value>
        /// The name.
        /// </value>
        public string Name { get; set; }
        /// <summary>
        /// Gets or sets the short name.
        /// </summary>
        /// <value>
        /// The short name.
        /// </value>
        public string ShortName { get; set; }
        /// <summary>
        /// Gets or sets the language.
        /// </summary>
        /// <value>
        /// The language.
        /// </value>
        public string Language { get; set; }
        /// <summary>
        /// Kept separate from Language, so display formatting can differ from the interface
        /// language.
        /// </summary>
        public string FormattingLocale { get; set; }
        /// <summary>
        /// Gets or sets the security banner.
        /// </summary>
        /// <value>
        /// The security banner.
        /// </value>
        public string SecurityBanner { get; set; }
        /// <summary>
        /// Gets or sets the security notice.
        /// </summary>
        /// <value>
        /// The security notice.
        /// </value>
        public string SecurityNotice { get; set; }
        /// <summary>
        /// Gets or sets the security notice stamp.
        /// </summary>
        /// <value>
        /// The security notice stamp.
        /// </value>
        public DateTime? SecurityNoticeStamp { get; set; }
        /// <summary>
        /// Gets or sets the security notice requirement.
        /// </summary>
        /// <value>
        /// The security notice requirement.
        /// </value>
        public SecurityNoticeRequirementEnum SecurityNoticeRequired { get; set; }
        /// <summary>
        /// Gets or sets the security notice acceptance.
        /// </summary>
        /// <value>
        /// The security notice acceptance.
        /// </value>
        public string SecurityNoticeAcceptance { get; set; }
        /// <summary>
        /// Gets or sets the tech information.
        /// </summary>
        /// <value>
        /// The tech information.
        /// </value>
        public string TechInfo { get; set; }
        /// <summary>
        /// Gets or sets the name of the tech.
        /// </summary>
        /// <value>
        /// The name of the tech.
        /// </value>
        public string TechName { get; set; }
        /// <summary>
        /// Gets or sets the tech phone.
        /// </summary>
        /// <value>
        /// The tech phone.
        /// </value>
        public string TechPhone { get; set; }
        /// <summary>
        /// Gets or sets the tech email.
        /// </summary>
        /// <value>
        /// The tech email.
        /// </value>
        public string TechEmail { get; set; }
        /// <summary>
        /// Gets or sets the information link.
        /// </summary>
        /// <value>
        /// The information link.
        /// </value>
        public string InformationLink { get; set; }
        /// <summary>
        /// Gets or sets the name of the information link.
        /// </summary>
        /// <value>
        /// The name of the information link.
        /// </value>
        public string InformationLinkName { get; set; }
        /// <summary>
        /// Gets or sets the contact link.
        /// </summary>
        /// <value>
        /// The contact link.
        /// </value>
        public string ContactLink { get; set; }
        /// <summary>
        /// Gets or sets the name of the contact link.
        /// </summary>
        /// <value>
        /// The name of the contact link.
        /// </value>
        public string ContactLinkName { get; set; }
        /// <summary>
        /// Gets or sets a value indicating whether [allow pass change requests].
        /// </summary>
        /// <value>
        /// <c>true</c> if [allow pass change requests]; otherwise, <c>false</c>.
        /// </value>
        public bool AllowPassChangeRequests { get; set; }
        /// <summary>
        /// Gets or sets the base URL.
        /// </summary>
        /// <value>
        /// The base URL.
        /// </value>
        public string BaseURL { get; set; }
        /// <summary>
        /// Gets or sets the notes.
        /// </summary>
        /// <value>
        /// The notes.
        /// </value>
        public string Notes { get; set; }
        /// <summary>
        /// Gets or sets the users count.
        /// </summary>
        /// <value>
        /// The users count.
        /// </value>
        public int UsersCount { get; set; }
        /// <summary>
        /// Gets or sets the folders count.
        /// </summary>
        /// <value>
        /// The folders count.
        /// </value>
        public int FoldersCount { get; set; }
        /// <summary>
        /// Gets or sets the files count.
        /// </summary>
        /// <value>
        /// The files count.
        /// </value>
        public int FilesCount { get; set; }
        /// <summary>
        /// Gets or sets if MFA trusted devices are enabled for the current Org.
        /// </summary>
        /// <value>
        /// <c>true</c> if MFA trusted devices are enabled for the current Org; otherwise, <c>false</c>.
        /// </value>
        public bool MfaTrustDeviceEnabled { get; set; }
    }
}
