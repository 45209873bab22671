namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// Handy enum to describe how much detail a log will capture.
    /// </summary>
    public enum LogLev
    {
        /// <summary>
        /// Don't log anything
        /// </summary>
        None = 0,

        /// <summary>
        /// Log errors only
        /// </summary>
        Error = 10,

        /// <summary>
        /// Log errors, and warnings
        /// </summary>
        Warning = 20,

        /// <summary>
        /// Log errors, warnings, and successes
        /// </summary>
        Success = 30,

        /// <summary>
        /// Log errors, warnings, and general info
        /// </summary>
        SomeDebug = 40,

        /// <summary>
        /// Log errors, warnings, and detailed info
        /// </summary>
        MoreDebug = 50,

        /// <summary>
        /// Log errors, warnings, and extremely detailed info
        /// </summary>
        AllDebug = 60,
    }
}
