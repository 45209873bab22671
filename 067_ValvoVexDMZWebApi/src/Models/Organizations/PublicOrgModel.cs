using System;
using ValvoVex.DMZ.Application.Contracts.Organizations;

namespace ValvoVex.DMZ.WebApi.Models.Organizations
{
    /// <summary>
    /// Model used to deliver public-level organization information that the UI login page requires.
    /// </summary>
    /// <remarks>
    /// If secured identifiers need to be used here, please contact the Mobile team for their implications.
    /// </remarks>
    public class PublicOrgModel
    {
        /// <summary>
        ///     Gets or sets the Id
        /// </summary>
        public string Id { get; set; }

        /// <summary>
        ///     Gets or sets the Name
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        ///     Gets or sets the ShortName
        /// </summary>
        public string ShortName { get; set; }

        /// <summary>
        ///     Gets or sets the Language
        /// </summary>
        public string Language { get; set; }

        /// <summary>
        ///     Gets or sets the FormattingLocale
        /// </summary>
        public string FormattingLocale { get; set; }

        /// <summary>
        ///     Gets or sets the SecurityBanner
        /// </summary>
        public string SecurityBanner { get; set; }

        /// <summary>
        ///     Gets or sets the SecurityNotice
        /// </summary>
        public string SecurityNotice { get; set; }

        /// <summary>
        ///     Gets or sets the SecurityNoticeStamp
        /// </summary>
        public DateTime? SecurityNoticeStamp { get; set; }

        /// <summary>
        ///     Gets or sets the SecurityNoticeRequired
        /// </summary>
        public SecurityNoticeRequirementEnum SecurityNoticeRequired { get; set; }

        /// <summary>
        ///     Gets or sets the SecurityNoticeAcceptance
        /// </summary>
        public string SecurityNoticeAcceptance { get; set; }

        /// <summary>
        ///     Gets or sets the TechInfo
        /// </summary>
        public string TechInfo { get; set; }

        /// <summary>
        ///     Gets or sets the TechName
        /// </summary>
        public string TechName { get; set; }

        /// <summary>
        ///     Gets or sets the TechPhone
        /// </summary>
        public string TechPhone { get; set; }

        /// <summary>
        ///     Gets or sets the TechEmail
        /// </summary>
        public string TechEmail { get; set; }

        /// <summary>
        ///     Gets or sets the InformationLink
        /// </summary>
        public string InformationLink { get; set; }

        /// <summary>
        ///     Gets or sets the InformationLinkName
        /// </summary>
        public string InformationLinkName { get; set; }

        /// <summary>
        ///     Gets or sets the ContactLink
        /// </summary>
        public string ContactLink { get; set; }

        /// <summary>
        ///     Gets or sets the ContactLinkName
        /// </summary>
        public string ContactLinkName { get; set; }

        /// <summary>
        ///     Gets or sets the AllowPassChangeRequests
        /// </summary>
        public bool AllowPassChangeRequests { get; set; }

        /// <summary>
        ///     Gets or sets the BaseURL
        /// </summary>
        public string BaseURL { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether device trust is enabled for this org.
        /// </summary>
        public bool MfaTrustDeviceEnabled { get; set; }
    }
}
