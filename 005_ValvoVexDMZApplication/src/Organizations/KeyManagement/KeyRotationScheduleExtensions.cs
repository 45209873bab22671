/*
 * Extension methods for KeyRotationSchedule. Normalize tidies a schedule's Days dictionary in
 * place, and IsValid checks it, relying on Normalize having removed null days first.
 * BeginKeyRotationHandler calls them in that order.
 */
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;
using ValvoVex.DMZ.Application.Contracts.Organizations;

namespace ValvoVex.DMZ.Application.Organizations.KeyManagement
{
    public static class KeyRotationScheduleExtensions
    {
        public static void Normalize(this KeyRotationSchedule schedule)
        {
            if (schedule == null) return;

            if (schedule.Days == null)
                schedule.Days = new System.Collections.Generic.Dictionary<System.DayOfWeek, RotationScheduleDay>();
            else
            {
                // The null-valued keys are copied with ToList first, since removing entries while
                // enumerating the dictionary would throw.
                foreach (var nullDay in schedule.Days.Where(d => d.Value == null).Select(kvp => kvp.Key).ToList())
                {
                    schedule.Days.Remove(nullDay);
                }
            }
        }

        public static bool IsValid(this KeyRotationSchedule schedule)
        {
            if (schedule == null) return false;
            // A disabled schedule is accepted whatever its days hold.
            if (!schedule.Enabled) return true;
            if (schedule.Days == null || schedule.Days.Count < 1) return false;

            foreach(var day in schedule.Days.Values)
            {
                if (day.StartHours < 0 || day.StartHours > 23) return false;
                if (day.StartMinutes < 0 || day.StartMinutes > 59) return false;
                if (day.EndHours < 0 || day.EndHours > 23) return false;
                if (day.EndMinutes < 0 || day.EndMinutes > 59) return false;
                if (day.EndHours < day.StartHours) return false;
                // Within the same hour the end minute must be strictly later, so 10:30 to 10:30
                // fails and 10:30 to 10:31 passes.
                if (day.StartHours == day.EndHours && day.EndMinutes <= day.StartMinutes) return false;
            }

            // Days is keyed by DayOfWeek, so it has at most seven entries, and the schedule fails
            // only when all seven are full days.
            return schedule.Days.Values.Where(isFullDay).Count() != 7; // Not every day of the week may have a full day schedule
        }

        private static bool isFullDay(RotationScheduleDay day)
        {
            // A full day allows slack at each end: 00:14 to 23:46 counts as full, while 00:15 to
            // 23:59 does not.
            return day.StartHours == 0 && day.StartMinutes < 15 && day.EndHours == 23 && day.EndMinutes > 45;
        }
    }
}
