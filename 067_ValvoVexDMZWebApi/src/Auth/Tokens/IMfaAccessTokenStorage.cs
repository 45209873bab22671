/*
 * Issues MFA access tokens for sign-on info and a ticket, and looks up, updates or removes the
 * info stored under a token.
 */
using ValvoVex.DMZ.ClassLib;
using Microsoft.Owin.Security;

namespace ValvoVex.DMZ.WebApi.Auth.Tokens
{
    public interface IMfaAccessTokenStorage
    {
        string CreateNewToken(SignonInfoDto signonInfoDto, AuthenticationTicket ticket, SILGlobals globals);
        SignonInfoDto GetTokenInfo(string token);
        void UpdateTokenInfo(string token, SignonInfoDto signonInfo);
        void Remove(string token);
    }
}
