using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using ValvoVex.DMZ.Application.Contracts.IoC;
using ValvoVex.DMZ.WebApi.Auth.Tokens;
using ValvoVex.DMZ.WebApi.Infrastructure;
using Microsoft.Owin.Security;
using Microsoft.Owin.Security.Infrastructure;

namespace ValvoVex.DMZ.WebApi.Auth
{
    /// <summary>
    /// Refresh tokens of the token endpoint: a refresh token is the ticket of the access token,
    /// written with the refresh token scope and valid for RefreshTokenTimeout minutes, and stored
    /// with its session. Each refresh token is used once: receiving it removes it, and the refresh
    /// grant issues a new one.
    /// </summary>
    public class ValvoVexRefreshTokenProvider : IAuthenticationTokenProvider
    {
        private readonly IIocContainer _container;

        public ValvoVexRefreshTokenProvider(IIocContainer container)
        {
            _container = container;
        }

        public void Create(AuthenticationTokenCreateContext context)
        {
            string sessionId = context.Ticket.Identity.FindFirst(ValvoVexAuthorizationServerProvider.SESSION_ID)?.Value;
            // A ticket without a session gets no refresh token.
            if (string.IsNullOrEmpty(sessionId))
            {
                return;
            }
            string userName = context.Ticket.Identity.FindFirst("Session-MyUsername")?.Value;

            DateTimeOffset now = DateTimeOffset.UtcNow;
            var properties = new AuthenticationProperties(new Dictionary<string, string>(context.Ticket.Properties.Dictionary))
            {
                IssuedUtc = now,
                ExpiresUtc = now.AddMinutes(_container.GetInstance<ISessionConfigurationProvider>().RefreshTokenTimeout)
            };
            var refreshTicket = new AuthenticationTicket(context.Ticket.Identity, properties);

            string token = GetConverter().GetTokenFromTicket(refreshTicket);
            if (_container.GetInstance<IRefreshTokenStorage>().TryAddTicket(token, sessionId, userName))
            {
                context.SetToken(token);
            }
        }

        public Task CreateAsync(AuthenticationTokenCreateContext context)
        {
            Create(context);
            return Task.FromResult(0);
        }

        /// <summary>
        /// Only a stored token gives its ticket back; the token is removed as it is read.
        /// </summary>
        public void Receive(AuthenticationTokenReceiveContext context)
        {
            if (!_container.GetInstance<IRefreshTokenStorage>().TryRemoveTicket(context.Token, out string _))
            {
                return;
            }
            AuthenticationTicket ticket = GetConverter().GetTicketFromToken(context.Token);
            if (ticket != null)
            {
                context.SetTicket(ticket);
            }
        }

        public Task ReceiveAsync(AuthenticationTokenReceiveContext context)
        {
            Receive(context);
            return Task.FromResult(0);
        }

        private IValvoVexTicketTokenConverter GetConverter()
        {
            // The data protector does not depend on the globals of a request.
            return _container.GetInstance<IValvoVexTicketTokenConverterFactory>().Create(null, DataProtectorScope.RefreshToken);
        }
    }
}
