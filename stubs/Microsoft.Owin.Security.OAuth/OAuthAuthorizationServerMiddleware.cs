using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Claims;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;
using Microsoft.Owin;
using Microsoft.Owin.Security;
using Microsoft.Owin.Security.DataHandler;
using Microsoft.Owin.Security.DataProtection;
using Microsoft.Owin.Security.Infrastructure;
using Microsoft.Owin.Security.OAuth;
using Newtonsoft.Json;

namespace Microsoft.Owin.Security.OAuth
{
    /// <summary>
    /// The token endpoint: the provider decides whether a request is one (MatchEndpoint), then
    /// validates the client and the grant (password, refresh_token, or any other grant_type as a
    /// custom extension); a validated ticket becomes an access token and, through the refresh
    /// token provider, a refresh token, answered as JSON. Failures answer 400 with an OAuth error.
    /// </summary>
    public class OAuthAuthorizationServerMiddleware : OwinMiddleware
    {
        private readonly OAuthAuthorizationServerOptions _options;

        public OAuthAuthorizationServerMiddleware(OwinMiddleware next, OAuthAuthorizationServerOptions options)
            : base(next)
        {
            _options = options ?? throw new ArgumentNullException(nameof(options));
            if (_options.Provider == null)
            {
                _options.Provider = new OAuthAuthorizationServerProvider();
            }
            if (_options.AccessTokenFormat == null)
            {
                _options.AccessTokenFormat = new TicketDataFormat(ProcessKeyDataProtector.Instance);
            }
            if (_options.RefreshTokenFormat == null)
            {
                _options.RefreshTokenFormat = new TicketDataFormat(ProcessKeyDataProtector.Instance);
            }
        }

        public override async Task Invoke(IOwinContext context)
        {
            var matchContext = new OAuthMatchEndpointContext(context, _options);
            if (_options.TokenEndpointPath.HasValue && _options.TokenEndpointPath == context.Request.Path)
            {
                matchContext.MatchesTokenEndpoint();
            }

            await _options.Provider.MatchEndpoint(matchContext);
            if (matchContext.IsRequestCompleted)
            {
                return;
            }

            // As the original: without AllowInsecureHttp a plain-http token request is not
            // answered here but passed on.
            if (matchContext.IsTokenEndpoint
                && (_options.AllowInsecureHttp || !string.Equals(context.Request.Scheme, "http", StringComparison.OrdinalIgnoreCase)))
            {
                await InvokeTokenEndpoint(context);
                return;
            }

            await Next.Invoke(context);
        }

        private async Task InvokeTokenEndpoint(IOwinContext context)
        {
            DateTimeOffset currentUtc = DateTimeOffset.UtcNow;
            currentUtc = currentUtc.Subtract(TimeSpan.FromMilliseconds(currentUtc.Millisecond));

            if (!string.Equals(context.Request.Method, "POST", StringComparison.OrdinalIgnoreCase))
            {
                await SendError(context, "invalid_request", null, null);
                return;
            }

            IFormCollection form = await context.Request.ReadFormAsync();

            var clientContext = new OAuthValidateClientAuthenticationContext(context, _options, form);
            await _options.Provider.ValidateClientAuthentication(clientContext);
            if (!clientContext.IsValidated)
            {
                await SendError(context, clientContext.HasError ? clientContext.Error : "invalid_client", clientContext.ErrorDescription, clientContext.ErrorUri);
                return;
            }

            string grantType = form.Get("grant_type");
            BaseValidatingTicketContext<OAuthAuthorizationServerOptions> grantContext;
            string defaultError;
            if (string.IsNullOrEmpty(grantType))
            {
                await SendError(context, "invalid_request", null, null);
                return;
            }
            else if (grantType == "password")
            {
                var scope = (form.Get("scope") ?? string.Empty).Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries).ToList();
                grantContext = new OAuthGrantResourceOwnerCredentialsContext(context, _options, clientContext.ClientId, form.Get("username"), form.Get("password"), scope);
                defaultError = "invalid_grant";
                await _options.Provider.GrantResourceOwnerCredentials((OAuthGrantResourceOwnerCredentialsContext)grantContext);
            }
            else if (grantType == "refresh_token")
            {
                AuthenticationTicket refreshTicket = await ReceiveRefreshTicket(context, form.Get("refresh_token"), currentUtc);
                if (refreshTicket == null)
                {
                    await SendError(context, "invalid_grant", null, null);
                    return;
                }
                grantContext = new OAuthGrantRefreshTokenContext(context, _options, refreshTicket, clientContext.ClientId);
                defaultError = "invalid_grant";
                await _options.Provider.GrantRefreshToken((OAuthGrantRefreshTokenContext)grantContext);
            }
            else
            {
                grantContext = new OAuthGrantCustomExtensionContext(context, _options, clientContext.ClientId, grantType, form);
                defaultError = "unsupported_grant_type";
                await _options.Provider.GrantCustomExtension((OAuthGrantCustomExtensionContext)grantContext);
            }

            if (!grantContext.IsValidated || grantContext.Ticket == null)
            {
                await SendError(context, grantContext.HasError ? grantContext.Error : defaultError, grantContext.ErrorDescription, grantContext.ErrorUri);
                return;
            }

            AuthenticationTicket ticket = grantContext.Ticket;
            ticket.Properties.IssuedUtc = currentUtc;
            ticket.Properties.ExpiresUtc = currentUtc.Add(_options.AccessTokenExpireTimeSpan);

            var tokenEndpointContext = new OAuthTokenEndpointContext(context, _options, ticket, form);
            await _options.Provider.TokenEndpoint(tokenEndpointContext);
            if (tokenEndpointContext.IsRequestCompleted)
            {
                return;
            }
            if (!tokenEndpointContext.TokenIssued)
            {
                await SendError(context, "invalid_grant", null, null);
                return;
            }
            ticket = new AuthenticationTicket(tokenEndpointContext.Identity, tokenEndpointContext.Properties);

            var accessTokenContext = new AuthenticationTokenCreateContext(context, _options.AccessTokenFormat, ticket);
            if (_options.AccessTokenProvider != null)
            {
                await _options.AccessTokenProvider.CreateAsync(accessTokenContext);
            }
            string accessToken = string.IsNullOrEmpty(accessTokenContext.Token) ? accessTokenContext.SerializeTicket() : accessTokenContext.Token;
            DateTimeOffset? accessTokenExpiresUtc = ticket.Properties.ExpiresUtc;

            var refreshTokenContext = new AuthenticationTokenCreateContext(context, _options.RefreshTokenFormat, accessTokenContext.Ticket);
            if (_options.RefreshTokenProvider != null)
            {
                await _options.RefreshTokenProvider.CreateAsync(refreshTokenContext);
            }
            string refreshToken = refreshTokenContext.Token;

            var body = new StringWriter();
            using (var writer = new JsonTextWriter(body))
            {
                writer.WriteStartObject();
                writer.WritePropertyName("access_token");
                writer.WriteValue(accessToken);
                writer.WritePropertyName("token_type");
                writer.WriteValue("bearer");
                if (accessTokenExpiresUtc.HasValue)
                {
                    writer.WritePropertyName("expires_in");
                    writer.WriteValue((long)(accessTokenExpiresUtc.Value - currentUtc).TotalSeconds);
                }
                if (!string.IsNullOrEmpty(refreshToken))
                {
                    writer.WritePropertyName("refresh_token");
                    writer.WriteValue(refreshToken);
                }
                foreach (var parameter in tokenEndpointContext.AdditionalResponseParameters)
                {
                    writer.WritePropertyName(parameter.Key);
                    writer.WriteValue(parameter.Value);
                }
                writer.WriteEndObject();
            }

            await WriteJson(context, 200, body.ToString());
        }

        private async Task<AuthenticationTicket> ReceiveRefreshTicket(IOwinContext context, string refreshToken, DateTimeOffset currentUtc)
        {
            if (string.IsNullOrEmpty(refreshToken))
            {
                return null;
            }

            var receiveContext = new AuthenticationTokenReceiveContext(context, _options.RefreshTokenFormat, refreshToken);
            if (_options.RefreshTokenProvider != null)
            {
                await _options.RefreshTokenProvider.ReceiveAsync(receiveContext);
            }
            else
            {
                receiveContext.DeserializeTicket(refreshToken);
            }

            AuthenticationTicket ticket = receiveContext.Ticket;
            if (ticket == null || (ticket.Properties.ExpiresUtc.HasValue && ticket.Properties.ExpiresUtc.Value < currentUtc))
            {
                return null;
            }
            return ticket;
        }

        private static Task SendError(IOwinContext context, string error, string errorDescription, string errorUri)
        {
            var body = new StringWriter();
            using (var writer = new JsonTextWriter(body))
            {
                writer.WriteStartObject();
                writer.WritePropertyName("error");
                writer.WriteValue(error);
                if (!string.IsNullOrEmpty(errorDescription))
                {
                    writer.WritePropertyName("error_description");
                    writer.WriteValue(errorDescription);
                }
                if (!string.IsNullOrEmpty(errorUri))
                {
                    writer.WritePropertyName("error_uri");
                    writer.WriteValue(errorUri);
                }
                writer.WriteEndObject();
            }
            return WriteJson(context, 400, body.ToString());
        }

        private static Task WriteJson(IOwinContext context, int statusCode, string json)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(json);
            context.Response.StatusCode = statusCode;
            context.Response.ContentType = "application/json;charset=UTF-8";
            context.Response.ContentLength = bytes.Length;
            context.Response.Headers.Set("Cache-Control", "no-cache");
            context.Response.Headers.Set("Pragma", "no-cache");
            context.Response.Headers.Set("Expires", "-1");
            return context.Response.WriteAsync(bytes);
        }
    }

    /// <summary>
    /// Used when the options name no token format: AES-256 encryption with an HMAC-SHA256 tag,
    /// under keys made at process start (tokens do not outlive the process).
    /// </summary>
    internal sealed class ProcessKeyDataProtector : IDataProtector
    {
        public static readonly ProcessKeyDataProtector Instance = new ProcessKeyDataProtector();

        private readonly byte[] _encryptionKey = new byte[32];
        private readonly byte[] _validationKey = new byte[32];

        private ProcessKeyDataProtector()
        {
            using (var random = RandomNumberGenerator.Create())
            {
                random.GetBytes(_encryptionKey);
                random.GetBytes(_validationKey);
            }
        }

        public byte[] Protect(byte[] userData)
        {
            using (var aes = Aes.Create())
            {
                aes.Key = _encryptionKey;
                aes.GenerateIV();
                byte[] cipher;
                using (var encryptor = aes.CreateEncryptor())
                {
                    cipher = encryptor.TransformFinalBlock(userData, 0, userData.Length);
                }
                byte[] data = aes.IV.Concat(cipher).ToArray();
                using (var hmac = new HMACSHA256(_validationKey))
                {
                    return data.Concat(hmac.ComputeHash(data)).ToArray();
                }
            }
        }

        public byte[] Unprotect(byte[] protectedData)
        {
            if (protectedData.Length < 16 + 16 + 32)
            {
                return null;
            }
            byte[] data = protectedData.Take(protectedData.Length - 32).ToArray();
            byte[] tag = protectedData.Skip(protectedData.Length - 32).ToArray();
            using (var hmac = new HMACSHA256(_validationKey))
            {
                byte[] expected = hmac.ComputeHash(data);
                int diff = 0;
                for (int i = 0; i < 32; i++)
                {
                    diff |= expected[i] ^ tag[i];
                }
                if (diff != 0)
                {
                    return null;
                }
            }
            using (var aes = Aes.Create())
            {
                aes.Key = _encryptionKey;
                aes.IV = data.Take(16).ToArray();
                using (var decryptor = aes.CreateDecryptor())
                {
                    return decryptor.TransformFinalBlock(data, 16, data.Length - 16);
                }
            }
        }
    }

    /// <summary>
    /// Bearer authentication: an "Authorization: Bearer token" header whose token unprotects to an
    /// unexpired ticket makes the ticket's identity the request user. A 401 answer gets a
    /// "WWW-Authenticate: Bearer" challenge.
    /// </summary>
    public class OAuthBearerAuthenticationMiddleware : OwinMiddleware
    {
        private readonly OAuthBearerAuthenticationOptions _options;

        public OAuthBearerAuthenticationMiddleware(OwinMiddleware next, OAuthBearerAuthenticationOptions options)
            : base(next)
        {
            _options = options ?? throw new ArgumentNullException(nameof(options));
            if (_options.AccessTokenFormat == null)
            {
                _options.AccessTokenFormat = new TicketDataFormat(ProcessKeyDataProtector.Instance);
            }
        }

        public override async Task Invoke(IOwinContext context)
        {
            AuthenticationTicket ticket = await Authenticate(context);
            if (ticket != null && _options.AuthenticationMode == AuthenticationMode.Active)
            {
                var principal = new ClaimsPrincipal(ticket.Identity);
                if (context.Request.User is ClaimsPrincipal existing)
                {
                    foreach (ClaimsIdentity identity in existing.Identities.Where(i => i.IsAuthenticated))
                    {
                        principal.AddIdentity(identity);
                    }
                }
                context.Request.User = principal;
            }

            await Next.Invoke(context);

            if (context.Response.StatusCode == 401 && _options.AuthenticationMode == AuthenticationMode.Active)
            {
                context.Response.Headers.Append("WWW-Authenticate", "Bearer");
            }
        }

        private async Task<AuthenticationTicket> Authenticate(IOwinContext context)
        {
            string authorization = context.Request.Headers.Get("Authorization");
            if (string.IsNullOrEmpty(authorization) || !authorization.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase))
            {
                return null;
            }
            string token = authorization.Substring("Bearer ".Length).Trim();
            if (token.Length == 0)
            {
                return null;
            }

            AuthenticationTicket ticket;
            if (_options.AccessTokenProvider != null)
            {
                var receiveContext = new AuthenticationTokenReceiveContext(context, _options.AccessTokenFormat, token);
                await _options.AccessTokenProvider.ReceiveAsync(receiveContext);
                ticket = receiveContext.Ticket;
            }
            else
            {
                ticket = _options.AccessTokenFormat.Unprotect(token);
            }

            if (ticket?.Identity == null)
            {
                return null;
            }
            if (ticket.Properties.ExpiresUtc.HasValue && ticket.Properties.ExpiresUtc.Value < DateTimeOffset.UtcNow)
            {
                return null;
            }

            var validateContext = new OAuthValidateIdentityContext(context, _options, ticket);
            validateContext.Validated();
            return validateContext.IsValidated ? validateContext.Ticket : null;
        }
    }
}

namespace Owin
{
    public static class OAuthAuthorizationServerExtensions
    {
        public static IAppBuilder UseOAuthAuthorizationServer(this IAppBuilder app, OAuthAuthorizationServerOptions options)
        {
            return app.Use(typeof(OAuthAuthorizationServerMiddleware), options);
        }
    }

    public static class OAuthBearerAuthenticationExtensions
    {
        public static IAppBuilder UseOAuthBearerAuthentication(this IAppBuilder app, OAuthBearerAuthenticationOptions options)
        {
            return app.Use(typeof(OAuthBearerAuthenticationMiddleware), options);
        }
    }
}
