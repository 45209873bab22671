/*
 * Lists the eight syslog severity levels; a lower number means a more urgent message.
 */
namespace ValvoVex.Net.Syslog
{
    public enum Severity
    {
        Emergency   = 0,
        Alert       = 1,
        Critical    = 2,
        Error       = 3,
        Warning     = 4,
        Notice      = 5,
        Informational = 6,
        Debug       = 7,
    }
}
