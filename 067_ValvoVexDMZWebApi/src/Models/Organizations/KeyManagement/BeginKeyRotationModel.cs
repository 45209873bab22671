namespace ValvoVex.DMZ.WebApi.Models.Organizations.KeyManagement
{
    /// <summary>
    /// Defines the <see cref="BeginKeyRotationModel" />.
    /// </summary>
    public class BeginKeyRotationModel
        : OrgPassphraseModel
    {
        /// <summary>
        /// Gets or sets the Schedule.
        /// </summary>
        public KeyRotationScheduleModel Schedule { get; set; }
    }
}
