using System.Collections.Generic;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>The sign-on sessions (activesessions) the engine removes.</summary>
    public class SILSessionEngine
    {
        private readonly SILGlobals m_globs;

        public SILSessionEngine(SILGlobals globs) { m_globs = globs; }

        /// <summary>Takes the session's row (activesessions) away.</summary>
        public bool SessionRemove(string sessionId)
        {
            DbConn conn = m_globs.objWrap.Connection;
            return conn != null && conn.DoExec("DELETE FROM activesessions WHERE SessionID=@s",
                new Dictionary<string, object> { { "@s", sessionId ?? string.Empty } }, out string _);
        }
    }
}
