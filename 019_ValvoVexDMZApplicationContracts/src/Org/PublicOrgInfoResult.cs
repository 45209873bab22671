/*
 * Pairs an optional error with organisation display data such as language, security banner and
 * notice, technical contact and links. IsSuccessful depends on Error alone, so a result can report
 * success while OrgInfo is null, and OrgInfo can be filled while an Error is set.
 */
using ValvoVex.DMZ.Application.Contracts.Request;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using System;

namespace ValvoVex.DMZ.Application.Contracts.Org
{
    public class PublicOrgInfoResult : IHasErrorResult
    {
        public bool IsSuccessful => Error == null;
        public Error Error { get; set; }
        public OrgInfoDto OrgInfo { get; set; }
    }
    public class OrgInfoDto
    {
        public string Id { get; set; }

        public string Name { get; set; }

        public string Language { get; set; }

        public string FormattingLocale { get; set; }

        public string SecurityBanner { get; set; }

        public string SecurityNotice { get; set; }

        /// <summary>
        /// Nullable, so an organisation without a recorded notice time can still be represented.
        /// </summary>
        public DateTime? SecurityNoticeStamp { get; set; }

        /// <summary>
        /// A newly created DTO holds NotRequired here, since that member has the value zero.
        /// </summary>
        public SecurityNoticeRequirementEnum SecurityNoticeRequired { get; set; }

        public string TechInfo { get; set; }

        public string TechName { get; set; }

        public string TechPhone { get; set; }

        public string TechEmail { get; set; }

        public string InformationLink { get; set; }

        public string InformationLinkName { get; set; }

        public string ContactLink { get; set; }

        public string ContactLinkName { get; set; }

        public bool AllowPassChangeRequests { get; set; }

        public string BaseURL { get; set; }

        public string MobileURL { get; set; }
    }
}
