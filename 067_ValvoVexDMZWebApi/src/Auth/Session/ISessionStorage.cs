/*
 * Holds sessions by id: lookup, issuing new ones, extending expiry and purging expired ones.
 */
using ValvoVex.DMZ.Core.Session;
using System.Web;

namespace ValvoVex.DMZ.WebApi.Auth.Session
{
    public interface ISessionStorage
    {
        ISession GetSession(string sessionId);

        ISession IssueNewSession(HttpContextBase context);

        void ResetSessionExpireTime(string sessionId);

        void ClearOverdueSessions();
    }
}
