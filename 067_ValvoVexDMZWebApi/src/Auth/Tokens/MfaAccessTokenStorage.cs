using System.Collections.Concurrent;
using ValvoVex.DMZ.ClassLib;
using Microsoft.Owin.Security;

namespace ValvoVex.DMZ.WebApi.Auth.Tokens
{
    /// <summary>
    /// The sign-ons paused at the multi-factor step, each under the mfa access token handed to the
    /// client (the ticket written with the mfa access token scope).
    /// </summary>
    public class MfaAccessTokenStorage : IMfaAccessTokenStorage
    {
        private readonly IValvoVexTicketTokenConverterFactory _converterFactory;
        private readonly ConcurrentDictionary<string, SignonInfoDto> _tokens = new ConcurrentDictionary<string, SignonInfoDto>();

        public MfaAccessTokenStorage(IValvoVexTicketTokenConverterFactory converterFactory)
        {
            _converterFactory = converterFactory;
        }

        public string CreateNewToken(SignonInfoDto signonInfoDto, AuthenticationTicket ticket, SILGlobals globals)
        {
            string token = _converterFactory.Create(globals, DataProtectorScope.MfaAccessToken).GetTokenFromTicket(ticket);
            _tokens[token] = signonInfoDto;
            return token;
        }

        public SignonInfoDto GetTokenInfo(string token)
        {
            if (string.IsNullOrEmpty(token))
            {
                return null;
            }
            return _tokens.TryGetValue(token, out SignonInfoDto info) ? info : null;
        }

        public void UpdateTokenInfo(string token, SignonInfoDto signonInfo)
        {
            if (!string.IsNullOrEmpty(token) && _tokens.ContainsKey(token))
            {
                _tokens[token] = signonInfo;
            }
        }

        public void Remove(string token)
        {
            if (!string.IsNullOrEmpty(token))
            {
                _tokens.TryRemove(token, out _);
            }
        }
    }
}
