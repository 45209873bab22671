/*
 * Holds a Count and three priority values labelled highest, lowest and middle for remote access
 * rules.
 */
namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.RemoteAccess
{
    public class HostAccessPriorityDto
    {
        public int Count { get; set; }
        public int NewHighest { get; set; }
        public int NewLowest { get; set; }
        public int NewMiddle { get; set; }
    }
}
