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

        // Other names that callers across the tree use for the same levels.
        Fatal = Error, CriticalError = Error, LogLevCritical = Error, BasicError = Error, Errors = Error,
        ERROR = Error, ERR = Error, Err = Error, error = Error, VERYIMPORTANT = Error,
        Warn = Warning, WARN = Warning, Warnings = Warning, MsgAndWarn = Warning,
        MsgOnly = Success, ProgramStatus = Success, Minimal = Success, Output = Success,
        Info = SomeDebug, INFO = SomeDebug, Information = SomeDebug, NOTICE = SomeDebug, Normal = SomeDebug,
        LogLevNormal = SomeDebug, Transfer = SomeDebug, Operation = SomeDebug, ENGINE = SomeDebug,
        ENGINE_STATE = SomeDebug, Timing = SomeDebug,
        Debug = MoreDebug, DEBUG = MoreDebug, debug = MoreDebug, LogLevDebug = MoreDebug, Detailed = MoreDebug,
        Detail = MoreDebug, ProcessFlow = MoreDebug, Logic = MoreDebug, Diagnostic = MoreDebug, Diag = MoreDebug,
        DevelopmentInfo = MoreDebug, DEBUG_LEVEL = MoreDebug,
        Trace = AllDebug, DebugVerbose = AllDebug, Verbose = AllDebug, LogLevVeryVerbose = AllDebug, Dump = AllDebug,
    }
}
