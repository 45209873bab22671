/*
 * Revokes a token and ends the session it belongs to. A refresh token is removed from
 * refresh-token storage, which yields its session id; for an access token the id comes from the
 * current user's SessionId claim. That session is then loaded and globals are built on it.
 * Refresh-token storage is cleared for that id, and then the user object removes the session.
 */
using System.Web;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.WebApi.Auth.Session;
using ValvoVex.DMZ.WebApi.Auth.Tokens;
using ValvoVex.DMZ.WebApi.Infrastructure;
using ValvoVex.DMZ.WebApi.Infrastructure.ExceptionHandling;
using Microsoft.Owin;

namespace ValvoVex.DMZ.WebApi.Auth.Revoke
{
    public class RevokeTokenManager : IRevokeTokenManager
    {
        private readonly ISILGetMsg _silGetMsg;
        private readonly IGlobsFactory _globsFactory;
        private readonly IRefreshTokenStorage _refreshTokenStorage;
        private readonly ISessionStorage _sessionStorage;

        public RevokeTokenManager(
            ISILGetMsg silGetMsg,
            IGlobsFactory globsFactory,
            IRefreshTokenStorage refreshTokenStorage,
            ISessionStorage sessionStorage)
        {
            _silGetMsg = silGetMsg;
            _globsFactory = globsFactory;
            _refreshTokenStorage = refreshTokenStorage;
            _sessionStorage = sessionStorage;
        }

        public void RevokeToken(RevokeTokenDto revokeTokenDto, IOwinContext context)
        {
            var sessionId = string.Empty;
            // When both flags are set, only the refresh-token path runs.
            if (revokeTokenDto.RefreshTokenRevokeRequired)
            {
                // An unknown or already removed refresh token fails with message 90006 before any
                // session is touched.
                if (!_refreshTokenStorage.TryRemoveTicket(revokeTokenDto.TokenToRevoke, out sessionId))
                {
                    throw new ValvoVexAuthorizationException(GetMessage(90006));
                }
            }
            else if (revokeTokenDto.AccessTokenRevokeRequired)
            {
                // The cast throws if the current identity is not a ClaimsIdentity; only the first
                // SessionId claim is used.
                var sessionIdClaim = ((System.Security.Claims.ClaimsIdentity)context.Authentication.User.Identity).FindFirst("SessionId");
                if (revokeTokenDto.AccessTokenRevokeRequired && sessionIdClaim == null)
                {
                    throw new ValvoVexAuthorizationException(GetMessage(90006));
                }
                sessionId = sessionIdClaim.Value;
            }

            RemoveSession(sessionId, context);
        }

        private void RemoveSession(string sessionId, IOwinContext context)
        {
            var session = _sessionStorage.GetSession(sessionId);
            var globs = InitGlobals(context, session);
            _refreshTokenStorage.RemoveTokenBySessionId(sessionId);
            globs.objUser.RemoveSession();
        }

        private string GetMessage(int messageId)
        {
            return _silGetMsg.GetMsg(messageId);
        }

        private SILGlobals InitGlobals(IOwinContext context, Core.Session.ISession session)
        {
            // The HttpContextBase is read from the OWIN environment under its full type name,
            // where the System.Web host stores it.
            var httpContext = context.Get<HttpContextBase>(typeof(HttpContextBase).FullName);
            _globsFactory.SetParams(
                httpContext.Request,
                httpContext.Response,
                session,
                httpContext.Application);

            // Keeps the default mapSession true, whereas SendOtpManager passes false for its fresh
            // session.
            return _globsFactory.GetGlobals();
        }
    }
}
