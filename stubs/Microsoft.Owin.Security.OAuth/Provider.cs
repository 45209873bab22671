using System.Threading.Tasks;

namespace Microsoft.Owin.Security.OAuth
{
    public interface IOAuthAuthorizationServerProvider
    {
        Task MatchEndpoint(OAuthMatchEndpointContext context);
        Task ValidateClientAuthentication(OAuthValidateClientAuthenticationContext context);
        Task GrantResourceOwnerCredentials(OAuthGrantResourceOwnerCredentialsContext context);
        Task GrantRefreshToken(OAuthGrantRefreshTokenContext context);
        Task GrantCustomExtension(OAuthGrantCustomExtensionContext context);
        Task TokenEndpoint(OAuthTokenEndpointContext context);
    }

    /// <summary>
    /// Default answers of the authorization server events: refresh grants are validated as they
    /// come, everything else is left unvalidated for a derived provider to decide.
    /// </summary>
    public class OAuthAuthorizationServerProvider : IOAuthAuthorizationServerProvider
    {
        public virtual Task MatchEndpoint(OAuthMatchEndpointContext context)
        {
            return Task.FromResult<object>(null);
        }

        public virtual Task ValidateClientAuthentication(OAuthValidateClientAuthenticationContext context)
        {
            return Task.FromResult<object>(null);
        }

        public virtual Task GrantResourceOwnerCredentials(OAuthGrantResourceOwnerCredentialsContext context)
        {
            return Task.FromResult<object>(null);
        }

        public virtual Task GrantRefreshToken(OAuthGrantRefreshTokenContext context)
        {
            context.Validated();
            return Task.FromResult<object>(null);
        }

        public virtual Task GrantCustomExtension(OAuthGrantCustomExtensionContext context)
        {
            return Task.FromResult<object>(null);
        }

        public virtual Task TokenEndpoint(OAuthTokenEndpointContext context)
        {
            return Task.FromResult<object>(null);
        }
    }
}
