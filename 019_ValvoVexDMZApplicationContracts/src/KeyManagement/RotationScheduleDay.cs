/*
 * One day's window, held as separate start and end hour and minute integers without range checks.
 */
namespace ValvoVex.DMZ.Application.Contracts.KeyManagement
{
    public class RotationScheduleDay
    {
        public int StartHours { get; set; }
        public int StartMinutes { get; set; }
        public int EndHours { get; set; }
        public int EndMinutes { get; set; }
    }
}
