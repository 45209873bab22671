using System;

namespace ValvoVex.DMZ.WebApi.Models.Settings.Security.UserAuth
{
    /// <summary>
    /// An object representing an Expiration policy
    /// </summary>
    public class ExpirationPolicyModel: SimpleExpirationPolicyModel
    {
        /// <summary>
        /// Description of the policy
        /// </summary>
        public string Description { get; set; }

        /// <summary>
        /// The number of days until the account expires after creation. In addition,
        /// this can be set to unlimited.
        /// </summary>
        public int CreationExpireTime { get; set; } = -1;

        /// <summary>
        /// The number of days until the account expires after last activity.
        /// In addition, this can be set to unlimited or never.
        /// </summary>
        public int ActivityExpireTime { get; set; } = -1;

        /// <summary>
        /// The number of excess of login failures that will cause expiration. In addition,
        /// this can be set to unlimited.
        /// </summary>
        public int SignonExpireNumber { get; set; } = -1;

        /// <summary>
        /// Gets or sets whether file transfer activity (AdHoc file transfer or Secure Messaging package
        /// download, internal or external, user/guest) keeps user alive or not.
        /// </summary>
        public bool ExpireAfterActivityIncludesPkgs { get; set; }

        /// <summary>
        /// Triggers an email notification to be sent to the user when their ValvoVex DMZ account is near
        /// expiration.
        /// </summary>
        public bool ExpirationNotice { get; set; }

        /// <summary>
        /// The prior number of days before the expiration date that the user will receive an expiration notice.
        /// This setting is ignored if ExpirationNotice is false.
        /// </summary>
        public int ExpireWarnTime { get; set; } = -1;

        /// <summary>
        /// Specific date at which time the user will expire (NoExpiration, 
        /// Specific Date = [DateTime]). A value of DateTime.MinValue indicates that the date is not set.
        /// </summary>
        public DateTime ExpireDate { get; set; } = DateTime.MinValue;

        /// <summary>
        /// Number of users who currently are assigned this policy
        /// </summary>
        public int NumUsing { get; set; } = -1;
    }
}
