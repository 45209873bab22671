/*
 * Builds SILGlobals from request, response, session and application state; the managers here call
 * SetParams before each GetGlobals.
 */
using System.Web;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core.Session;

namespace ValvoVex.DMZ.WebApi.Infrastructure
{
    public interface IGlobsFactory
    {
        void SetParams(HttpRequestBase req, HttpResponseBase resp, ISession sess, HttpApplicationStateBase appState);

        SILGlobals GetGlobals(bool mapSession = true);
    }
}
