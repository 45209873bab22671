/*
 * Revokes a refresh or access token for the given OWIN context.
 */
using Microsoft.Owin;

namespace ValvoVex.DMZ.WebApi.Auth.Revoke
{
    public interface IRevokeTokenManager
    {
        void RevokeToken(RevokeTokenDto revokeTokenDto, IOwinContext context);
    }
}
