using System;

using Newtonsoft.Json;

namespace ValvoVex.DMZ.WebApi.Models.Organizations.KeyManagement
{
    /// <summary>
    /// Defines the <see cref="OrgKeyReminderModel" />.
    /// </summary>
    internal class OrgKeyReminderModel
    {
        /// <summary>
        /// Gets or sets the OrgID.
        /// </summary>
        public int OrgID { get; set; }

        /// <summary>
        /// Gets or sets the ReminderDate.
        /// </summary>
        public DateTime? ReminderDate { get; set; }
    }
}
