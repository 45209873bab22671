namespace ValvoVex.DMZ.WebApi.Models.Settings.Security.UserAuth
{
    /// <summary>
    /// An object representing a simple Expiration policy
    /// </summary>
    public class SimpleExpirationPolicyModel
    {
        /// <summary>
        /// ID of the policy
        /// </summary>
        public int Id { get; set; }

        /// <summary>
        /// Name of the policy
        /// </summary>
        public string Name { get; set; }
    }
}
