namespace ValvoVex.DMZ.WebApi.Models.Organizations.KeyManagement
{
    /// <summary>
    /// Defines the <see cref="SetRotationScheduleModel" />.
    /// </summary>
    public class SetRotationScheduleModel
    {
        /// <summary>
        /// Gets or sets the Schedule.
        /// </summary>
        public KeyRotationScheduleModel Schedule { get; set; }
    }
}
