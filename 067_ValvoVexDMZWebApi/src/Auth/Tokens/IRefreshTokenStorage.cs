/*
 * Tracks refresh tickets by key with their session id and user name, allowing removal by key or by
 * session.
 */
namespace ValvoVex.DMZ.WebApi.Auth.Tokens
{
    public interface IRefreshTokenStorage
    {
        bool DoesTicketExist(string ticketKey);
        bool DoesTokenWithSessionIdExists(string sessionId);
        bool TryAddTicket(string ticketKey, string sessionId, string userName);
        bool TryRemoveTicket(string ticketKey, out string sessionId);
        void RemoveTokenBySessionId(string sessionId);
    }
}
