/*
 * Lists the 24 standard syslog facility codes, 0 through 23. A syslog priority is facility times 8
 * plus severity, so Local0 with Error gives 16*8+3 = 131.
 */
namespace ValvoVex.Net.Syslog
{
    public enum Facility
    {
        Kernel  = 0,
        User    = 1,
        Mail    = 2,
        System  = 3,
        SecAuth1 = 4,
        Syslogd = 5,
        LinePrinter = 6,
        NetworkNews = 7,
        UUCP    = 8,
        Clock1  = 9,
        SecAuth2 = 10,
        FTP     = 11,
        NTP     = 12,
        LogAudit = 13,
        LogAlert = 14,
        Clock2  = 15,
        Local0  = 16,
        Local1  = 17,
        Local2  = 18,
        Local3  = 19,
        Local4  = 20,
        Local5  = 21,
        Local6  = 22,
        Local7  = 23,
    }
}
