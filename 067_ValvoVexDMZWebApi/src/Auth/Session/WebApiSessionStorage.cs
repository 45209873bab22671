/*
 * Keeps sessions in memory in a concurrent dictionary keyed by session id, each wrapped with the
 * configured session timeout. Looking up an unknown id creates and stores an empty session, so
 * GetSession and ResetSessionExpireTime never get null. New ids come from ASP.NET's
 * SessionIDManager. Expired sessions stay stored until ClearOverdueSessions removes them.
 */
using System.Collections.Concurrent;
using System.Linq;
using System.Web;
using System.Web.SessionState;
using ValvoVex.DMZ.Core.Session;
using ValvoVex.DMZ.WebApi.Infrastructure;

namespace ValvoVex.DMZ.WebApi.Auth.Session
{
    public class WebApiSessionStorage : ISessionStorage
    {
        private readonly ISessionConfigurationProvider _sessionConfigurationProvider;
        private readonly ConcurrentDictionary<string, WebApiSessionWrapper> _storage;

        public WebApiSessionStorage(ISessionConfigurationProvider sessionConfigurationProvider)
        {
            _sessionConfigurationProvider = sessionConfigurationProvider;
            _storage = new ConcurrentDictionary<string, WebApiSessionWrapper>();
        }

        public ISession GetSession(string sessionId)
        {
            return GetSessionImpl(sessionId);
        }

        private WebApiSessionWrapper GetSessionImpl(string sessionId)
        {
            // If two threads race to add the same id, TryAdd keeps the first wrapper and the
            // indexer returns that one to both.
            if (!_storage.ContainsKey(sessionId))
            {
                _storage.TryAdd(sessionId, new WebApiSessionWrapper(sessionId, _sessionConfigurationProvider.SessionTimeout));
            }

            return _storage[sessionId];
        }

        public ISession IssueNewSession(HttpContextBase context)
        {
            var wrapper = new WebApiSessionWrapper((new SessionIDManager()).CreateSessionID(context.ApplicationInstance.Context), _sessionConfigurationProvider.SessionTimeout);
            _storage.TryAdd(wrapper.SessionId, wrapper);
            return wrapper;
        }

        public void ResetSessionExpireTime(string sessionId)
        {
            WebApiSessionWrapper wrapper = GetSessionImpl(sessionId);
            // An expired session is not revived; its expiry stays in the past.
            if (wrapper.IsExpired)
            {
                return;
            }
            wrapper.ResetExpireTime();
        }

        public void ClearOverdueSessions()
        {
            // ToList takes a snapshot, so entries are removed only after enumeration has ended.
            var expiredSessions = _storage.Where(i => i.Value.IsExpired).ToList();
            foreach (var session in expiredSessions)
            {
                _storage.TryRemove(session.Key, out WebApiSessionWrapper _);
            }
        }
    }
}
