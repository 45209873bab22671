namespace ValvoVex.DMZ.WebApi.Models.Settings.Security.Password
{
    /// <summary>
    /// An object representing a simple Password policy
    /// </summary>
    public class SimplePasswordAgingPolicyModel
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
