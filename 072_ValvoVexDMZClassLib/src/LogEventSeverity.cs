namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>How much a page's log line matters, on the scale of SILDebug.Log (Core LogLev: lower is more important).</summary>
    public enum LogEventSeverity
    {
        Critical = 10,
        Major = 20,
        Normal = 30,
        Minor = 40,
        Detailed = 50,
    }
}
