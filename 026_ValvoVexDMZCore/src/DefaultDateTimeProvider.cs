using System;
using ValvoVex.DMZ.Crosscutting.Contracts;

namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// The system clock.
    /// </summary>
    public class DefaultDateTimeProvider : IDateTimeProvider
    {
        public DateTime GetNow()
        {
            return DateTime.Now;
        }

        public DateTime GetUtcNow()
        {
            return DateTime.UtcNow;
        }
    }
}
