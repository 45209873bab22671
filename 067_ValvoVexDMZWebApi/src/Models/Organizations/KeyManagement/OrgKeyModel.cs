namespace ValvoVex.DMZ.WebApi.Models.Organizations.KeyManagement
{
    /// <summary>
    /// Defines the <see cref="OrgKeyModel" />.
    /// </summary>
    public class OrgKeyModel
        : OrgKeyPublicModel
    {
        /// <summary>
        /// Gets or sets the Key.
        /// </summary>
        public string Key { get; set; }

        /// <summary>
        /// Gets or sets the KeyBytes.
        /// </summary>
        public byte[] KeyBytes { get; set; }

        /// <summary>
        /// Gets or sets the IdBytes.
        /// </summary>
        public byte[] IdBytes { get; set; }
    }
}
