using System;
using System.Collections.Generic;
using System.Web;

namespace ValvoVex.DMZ.WebApi.Models.Organizations.KeyManagement
{
    using ValvoVex.DMZ.Application.Contracts.KeyManagement;

    /// <summary>
    /// Defines the <see cref="KeyRotationScheduleModel" />.
    /// </summary>
    public class KeyRotationScheduleModel
        : ISanitizable
    {
        /// <summary>
        /// Gets or sets a value indicating whether this <see cref="KeyRotationScheduleModel"/> is
        /// enabled.
        /// </summary>
        public bool Enabled { get; set; }

        /// <summary>
        /// The Days.
        /// </summary>
        /// <value>
        /// A <see cref="Dictionary{K,V}"/> using <see cref="DayOfWeek"/> as the key and
        /// <see cref="ValvoVex.DMZ.Application.Contracts.KeyManagement.RotationScheduleDay"/> as the
        /// value.
        /// </value>
        public Dictionary<DayOfWeek, RotationScheduleDay> Days { get; set; } = new Dictionary<DayOfWeek, RotationScheduleDay>();

        /// <inheritdoc />
        public bool CanAutoSanitize()
        {
            // Always false: this model opts out of automatic sanitizing, and SanitizeContents does
            // nothing, so Days passes through as sent.
            return false;
        }

        /// <inheritdoc />
        public string[] PropertiesToIgnore()
        {
            // Returns an empty array rather than null, so callers can iterate it directly.
            return new string[] { };
        }

        /// <inheritdoc />
        public void SanitizeContents()
        {
        }
    }
}
