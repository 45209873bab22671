/*
 * Carries one log message's level, text and type to OnLog handlers; FireLog fills the internal
 * fields, and handlers read them through the getters.
 */
using System;

namespace nsoftware.IPWorksSSH
{
    public class CertmgrLogEventArgs : EventArgs {
        #pragma warning disable 1591

        public int LogLevel { get { return _LogLevel; } }
        public string Message { get { return _Message; } }
        public string LogType { get { return _LogType; } }

        internal string Charset = null;
        internal int _LogLevel = 0;
        internal string _Message = null;
        internal string _LogType = null;

        #pragma warning restore 1591
    }
}
