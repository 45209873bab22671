using System;
using System.Collections.Concurrent;
using System.Linq;

namespace ValvoVex.DMZ.WebApi.Auth.Tokens
{
    /// <summary>
    /// The refresh tokens issued and not yet used or revoked, each with the session and user it
    /// was issued for. The schema has no table for them and the sessions they name are kept in
    /// memory (WebApiSessionStorage), so they are kept in memory as well and end with the process.
    /// </summary>
    public class RefreshTokenDbStorage : IRefreshTokenStorage
    {
        private readonly ConcurrentDictionary<string, Tuple<string, string>> _tickets =
            new ConcurrentDictionary<string, Tuple<string, string>>(StringComparer.Ordinal);

        public bool DoesTicketExist(string ticketKey)
        {
            return !string.IsNullOrEmpty(ticketKey) && _tickets.ContainsKey(ticketKey);
        }

        public bool DoesTokenWithSessionIdExists(string sessionId)
        {
            return _tickets.Values.Any(t => t.Item1 == sessionId);
        }

        public bool TryAddTicket(string ticketKey, string sessionId, string userName)
        {
            return _tickets.TryAdd(ticketKey, Tuple.Create(sessionId, userName));
        }

        public bool TryRemoveTicket(string ticketKey, out string sessionId)
        {
            sessionId = null;
            if (string.IsNullOrEmpty(ticketKey) || !_tickets.TryRemove(ticketKey, out Tuple<string, string> entry))
            {
                return false;
            }
            sessionId = entry.Item1;
            return true;
        }

        public void RemoveTokenBySessionId(string sessionId)
        {
            foreach (var entry in _tickets.Where(t => t.Value.Item1 == sessionId).ToList())
            {
                _tickets.TryRemove(entry.Key, out _);
            }
        }
    }
}
