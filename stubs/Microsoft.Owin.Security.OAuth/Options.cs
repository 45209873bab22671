// Stand-in for the Microsoft.Owin.Security.OAuth NuGet package, which no registry here serves. Only
// the members this project calls, written from those callers (067 Startup and
// ValvoVexAuthorizationServerProvider): a token endpoint that dispatches grants to the provider and
// issues access and refresh tokens, and bearer authentication that reads them back.

using System;
using Microsoft.Owin;
using Microsoft.Owin.Security;
using Microsoft.Owin.Security.Infrastructure;

namespace Microsoft.Owin.Security.OAuth
{
    public class OAuthAuthorizationServerOptions : AuthenticationOptions
    {
        public OAuthAuthorizationServerOptions()
            : base(OAuthDefaults.AuthenticationType)
        {
            AccessTokenExpireTimeSpan = TimeSpan.FromMinutes(20);
        }

        public PathString TokenEndpointPath { get; set; }

        public TimeSpan AccessTokenExpireTimeSpan { get; set; }

        /// <summary>
        /// False: the token endpoint answers only requests that came over https.
        /// </summary>
        public bool AllowInsecureHttp { get; set; }

        public IOAuthAuthorizationServerProvider Provider { get; set; }

        public ISecureDataFormat<AuthenticationTicket> AccessTokenFormat { get; set; }

        public ISecureDataFormat<AuthenticationTicket> RefreshTokenFormat { get; set; }

        public IAuthenticationTokenProvider AccessTokenProvider { get; set; }

        public IAuthenticationTokenProvider RefreshTokenProvider { get; set; }
    }

    public class OAuthBearerAuthenticationOptions : AuthenticationOptions
    {
        public OAuthBearerAuthenticationOptions()
            : base(OAuthDefaults.AuthenticationType)
        {
        }

        public ISecureDataFormat<AuthenticationTicket> AccessTokenFormat { get; set; }

        public IAuthenticationTokenProvider AccessTokenProvider { get; set; }
    }

    public static class OAuthDefaults
    {
        public const string AuthenticationType = "Bearer";
    }
}
