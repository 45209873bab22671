namespace ValvoVex.DMZ.WebApi.Models.Organizations.KeyManagement
{
    /// <summary>
    /// Defines the <see cref="RotationScheduleDayModel" />.
    /// </summary>
    public class RotationScheduleDayModel
    {
        /// <summary>
        /// Gets or sets the StartHours.
        /// </summary>
        public int StartHours { get; set; }

        /// <summary>
        /// Gets or sets the StartMinutes.
        /// </summary>
        public int StartMinutes { get; set; }

        /// <summary>
        /// Gets or sets the EndHours.
        /// </summary>
        public int EndHours { get; set; }

        /// <summary>
        /// Gets or sets the EndMinutes.
        /// </summary>
        public int EndMinutes { get; set; }
    }
}
