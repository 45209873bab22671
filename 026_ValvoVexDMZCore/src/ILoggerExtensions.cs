using System;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// Shorthand logging calls on any ILogger, each one a LogMessage at a fixed level.
    /// </summary>
    public static class ILoggerExtensions
    {
        public static void Debug(this ILogger logger, string message)
        {
            logger.LogMessage(LogLev.Debug, message);
        }

        public static void Info(this ILogger logger, string message)
        {
            logger.LogMessage(LogLev.Info, message);
        }

        public static void Warning(this ILogger logger, string message)
        {
            logger.LogMessage(LogLev.Warning, message);
        }

        public static void Error(this ILogger logger, string message)
        {
            logger.LogMessage(LogLev.Error, message);
        }

        /// <summary>
        /// Logs the exception, its inner exceptions and its stack trace as errors.
        /// </summary>
        public static void Exception(this ILogger logger, string context, Exception ex)
        {
            Exception(logger, LogLev.Error, context, ex);
        }

        /// <summary>
        /// Logs the exception, its inner exceptions and its stack trace at the given level.
        /// </summary>
        public static void Exception(this ILogger logger, LogLev level, string context, Exception ex)
        {
            foreach (string line in MakeExceptionLogMessages(context, ex))
                logger.LogMessage(level, line);
        }

        /// <summary>
        /// The lines that describe an exception: one per exception in the inner chain (type and
        /// message), then the stack trace of the outermost one.
        /// </summary>
        public static IEnumerable<string> MakeExceptionLogMessages(string context, Exception ex)
        {
            var lines = new List<string>();
            if (ex == null)
            {
                lines.Add(context + ": (no exception)");
                return lines;
            }
            lines.Add($"{context}: caught {ex.GetType().FullName}: {ex.Message}");
            for (Exception inner = ex.InnerException; inner != null; inner = inner.InnerException)
                lines.Add($"{context}: inner {inner.GetType().FullName}: {inner.Message}");
            if (!string.IsNullOrEmpty(ex.StackTrace))
            {
                foreach (string frame in ex.StackTrace.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries))
                    lines.Add($"{context}: {frame.Trim()}");
            }
            return lines;
        }
    }
}
