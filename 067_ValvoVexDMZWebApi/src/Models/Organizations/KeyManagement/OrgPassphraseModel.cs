namespace ValvoVex.DMZ.WebApi.Models.Organizations.KeyManagement
{
    /// <summary>
    /// Defines the <see cref="OrgPassphraseModel" />.
    /// </summary>
    public class OrgPassphraseModel
    {
        /// <summary>
        /// Gets or sets the Passphrase.
        /// </summary>
        public string Passphrase { get; set; }
    }
}
