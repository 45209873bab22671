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

        // Other names that callers across the tree use for the same levels. Where callers step
        // a logger up through several names (Output, Debug, Detail, Dump; Output, Debug,
        // Operation, Timing; Info before Debug), those names keep that order.
        Fatal = Error, CriticalError = Error, LogLevCritical = Error, BasicError = Error, Errors = Error,
        ERROR = Error, ERR = Error, Err = Error, error = Error, VERYIMPORTANT = Error,
        Warn = Warning, WARN = Warning, Warnings = Warning, MsgAndWarn = Warning,
        Info = Success, INFO = Success, Information = Success, NOTICE = Success, Normal = Success,
        LogLevNormal = Success, Transfer = Success, Minimal = Success, MsgOnly = Success,
        ProgramStatus = Success, Output = Success,
        Debug = SomeDebug, DEBUG = SomeDebug, debug = SomeDebug, LogLevDebug = SomeDebug, ProcessFlow = SomeDebug,
        Logic = SomeDebug, DEBUG_LEVEL = SomeDebug, ENGINE = SomeDebug, ENGINE_STATE = SomeDebug,
        Detail = MoreDebug, Detailed = MoreDebug, Operation = MoreDebug, Diagnostic = MoreDebug, Diag = MoreDebug,
        DevelopmentInfo = MoreDebug,
        Trace = AllDebug, DebugVerbose = AllDebug, Verbose = AllDebug, LogLevVeryVerbose = AllDebug, Dump = AllDebug,
        Timing = AllDebug,
    }
}
