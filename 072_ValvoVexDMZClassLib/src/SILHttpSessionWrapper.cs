using System.Web.SessionState;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// The web session of a request as the globals see it: the ASP.NET session state (null where a
    /// handler runs without one) beside the globals of the request.
    /// </summary>
    public partial class SILHttpSessionWrapper
    {
        public SILHttpSessionWrapper(SILGlobals globals, HttpSessionState session)
        {
            Globals = globals;
            Session = session;
        }

        public SILGlobals Globals { get; }

        public HttpSessionState Session { get; }
    }
}
