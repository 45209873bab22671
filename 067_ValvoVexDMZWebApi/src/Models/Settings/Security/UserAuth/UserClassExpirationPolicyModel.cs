namespace ValvoVex.DMZ.WebApi.Models.Settings.Security.UserAuth
{
    /// <summary>
    /// An object representing the expiration policies for the different user classes
    /// </summary>
    public class UserClassExpirationPolicyModel
    {
        /// <summary>
        /// The ID for the ValvoVex admin expiration policy
        /// </summary>
        public int AdminExpirationPolicyId { get; set; }

        /// <summary>
        /// The ID for the file admin expiration policy
        /// </summary>
        public int FileAdminExpirationPolicyId { get; set; }

        /// <summary>
        /// The ID for the user expiration policy
        /// </summary>
        public int UserExpirationPolicyId { get; set; }

        /// <summary>
        /// The ID for elevated temp user expiration policy
        /// </summary>
        public int TempUserExpirationPolicyId { get; set; }
    }
}
