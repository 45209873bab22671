namespace ValvoVex.DMZ.WebApi.Models.Settings.Security.Password
{
    /// <summary>
    /// An object representing the password aging policies for the different user classes
    /// </summary>
    public class UserClassPasswordAgingPolicyModel
    {
        /// <summary>
        /// The ID for the ValvoVex admin password aging policy
        /// </summary>
        public int AdminPasswordAgingPolicyId { get; set; }

        /// <summary>
        /// The ID for the file admin password aging policy
        /// </summary>
        public int FileAdminPasswordAgingPolicyId { get; set; }

        /// <summary>
        /// The ID for the user password aging policy
        /// </summary>
        public int UserPasswordAgingPolicyId { get; set; }

        /// <summary>
        /// The ID for elevated temp user password aging policy
        /// </summary>
        public int TempUserPasswordAgingPolicyId { get; set; }
    }
}
