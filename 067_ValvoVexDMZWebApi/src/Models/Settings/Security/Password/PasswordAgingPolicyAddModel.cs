namespace ValvoVex.DMZ.WebApi.Models.Settings.Security.Password
{
    /// <summary>
    /// An object used as input for adding an Password policy
    /// </summary>
    public class PasswordAgingPolicyAddModel
    {
        /// <summary>
        /// Name of the policy
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Description of the policy
        /// </summary>
        public string Description { get; set; }

        /// <summary>
        /// How many days until the password expires.
        /// </summary>
        public int PasswordAgeTime { get; set; } = -1;

        /// <summary>
        /// Triggers the user to change their password X days before it expires.
        /// </summary>
        public int PasswordAgeWarn { get; set; } = -1;

        /// <summary>
        /// Number of days the user has to change an expired password.
        /// </summary>
        public int PasswordAgeGrace { get; set; } = -1;
    }
}
