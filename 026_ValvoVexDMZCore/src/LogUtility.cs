/*
 * Sends log messages to a registered ILogger and, when UseConsole is set, also to the console. The
 * Logger property keeps the logger in the current HTTP session under "DebugLogger" when a session
 * exists and in a static field otherwise. A logger set outside a request is therefore not seen
 * inside one, and each session keeps its own.
 */
using System;
using System.Text;
using System.Web;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.Core
{

    public static class LogUtility
    {
        /// <summary>
        /// Logger used when there is no HTTP context or session.
        /// </summary>
        private static ILogger s_logger;
        
        /// <summary>
        /// Reference to the registered logger <c>ILogger</c> that has been correctly registered. Will return null if one has not been registered.
        /// </summary>
        /// <returns>
        /// A reference to the currently registered <c>ILogger</c> interface that has been registered.    
        /// </returns>
        public static ILogger Logger
        {
            get
            {
                // events/sessions are never usable after app shutdown, but can still be called ...
                if(HttpContext.Current == null || HttpContext.Current.Session == null)
                {
                    return s_logger;
                }
                return (ILogger)HttpContext.Current.Session["DebugLogger"];
            }
            set
            {
                if(HttpContext.Current == null || HttpContext.Current.Session == null)
                {
                    s_logger=value;
                }else
                {
                    HttpContext.Current.Session["DebugLogger"] = value;
                }
            }
        }
        
        /// <summary>
        /// Static, so it applies to every thread and session in the process.
        /// </summary>
        private static bool m_console;

        public static bool UseConsole
        {
            get
            {
                return m_console;
            }
            set
            {
                m_console = value;
            }
        }

        public static void SetConsoleEncoding(Encoding encoding)
        {
            Console.OutputEncoding = encoding;
        }

        /// <summary>
        /// Reads Logger on each call, so the session's logger is used when one is active; with no
        /// logger and the console off, the message is dropped.
        /// </summary>
        public static void Log(LogLev lvl, string msg)
        {
            var logger = Logger;
            if (logger != null)
            {
                logger.LogMessage(lvl, msg);
            }
            if (m_console)
            {
                Console.WriteLine(msg);
            }
        }

        /// <summary>
        /// msg is a composite format string for both outputs, so literal braces in it must be
        /// doubled.
        /// </summary>
        public static void Log(LogLev lvl, string msg, params object[] vals)
        {
            var logger = Logger;
            if (logger != null)
            {
                logger.LogMessage(lvl, String.Format(msg,vals));
            }
            if (m_console)
            {
                Console.WriteLine(msg,vals);
            }
        }

        /// <summary>
        /// Writes two lines per exception, the message and then the stack trace, first for ex and
        /// then for each inner exception down the chain.
        /// </summary>
        public static void LogException(LogLev lvl, string source, Exception ex)
        {
            Log(lvl, source + ": Caught exception " + ex.GetType().Name + ": " + ex.Message);
            Log(lvl, source + ": Exception stack trace:" + Environment.NewLine + ex.StackTrace);
            for (Exception iexp = ex.InnerException; iexp != null; iexp = iexp.InnerException)
            {
                Log(lvl, source + ": Inner exception "+iexp.GetType().Name+": " + iexp.Message);
                Log(lvl, source + ": Inner exception stack trace:" + Environment.NewLine + iexp.StackTrace);
            }
        }
    }

}
