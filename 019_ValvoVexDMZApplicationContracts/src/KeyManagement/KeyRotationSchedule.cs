using System;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contracts.KeyManagement
{
    /// <summary>
    /// Weekly windows in which key rotation may run.
    /// </summary>
    public class KeyRotationSchedule
    {
        /// <summary>
        /// Contains the days of the week that the task is enabled
        /// </summary>
        public Dictionary<DayOfWeek, RotationScheduleDay> Days { get; set; } = new Dictionary<DayOfWeek, RotationScheduleDay>();
        /// <summary>
        /// When false, the Days entries are kept but not applied.
        /// </summary>
        public bool Enabled { get; set; }
    }
}
