using System;
using System.Threading.Tasks;
using Microsoft.Owin.Security.Provider;

namespace Microsoft.Owin.Security.Provider
{
    /// <summary>
    /// What every provider event gets: the request's OWIN context.
    /// </summary>
    public abstract class BaseContext
    {
        protected BaseContext(IOwinContext context)
        {
            OwinContext = context;
        }

        public IOwinContext OwinContext { get; }

        public IOwinRequest Request => OwinContext.Request;

        public IOwinResponse Response => OwinContext.Response;
    }

    public abstract class BaseContext<TOptions> : BaseContext
    {
        protected BaseContext(IOwinContext context, TOptions options)
            : base(context)
        {
            Options = options;
        }

        public TOptions Options { get; }
    }
}

namespace Microsoft.Owin.Security.Infrastructure
{
    /// <summary>
    /// Issues (Create) and reads back (Receive) tokens of a kind, for example refresh tokens.
    /// </summary>
    public interface IAuthenticationTokenProvider
    {
        void Create(AuthenticationTokenCreateContext context);

        Task CreateAsync(AuthenticationTokenCreateContext context);

        void Receive(AuthenticationTokenReceiveContext context);

        Task ReceiveAsync(AuthenticationTokenReceiveContext context);
    }

    public class AuthenticationTokenCreateContext : BaseContext
    {
        private readonly ISecureDataFormat<AuthenticationTicket> _secureDataFormat;

        public AuthenticationTokenCreateContext(IOwinContext context, ISecureDataFormat<AuthenticationTicket> secureDataFormat, AuthenticationTicket ticket)
            : base(context)
        {
            _secureDataFormat = secureDataFormat ?? throw new ArgumentNullException(nameof(secureDataFormat));
            Ticket = ticket ?? throw new ArgumentNullException(nameof(ticket));
        }

        public string Token { get; protected set; }

        public AuthenticationTicket Ticket { get; protected set; }

        public string SerializeTicket()
        {
            return _secureDataFormat.Protect(Ticket);
        }

        public void SetToken(string tokenValue)
        {
            Token = tokenValue ?? throw new ArgumentNullException(nameof(tokenValue));
        }
    }

    public class AuthenticationTokenReceiveContext : BaseContext
    {
        private readonly ISecureDataFormat<AuthenticationTicket> _secureDataFormat;

        public AuthenticationTokenReceiveContext(IOwinContext context, ISecureDataFormat<AuthenticationTicket> secureDataFormat, string token)
            : base(context)
        {
            _secureDataFormat = secureDataFormat ?? throw new ArgumentNullException(nameof(secureDataFormat));
            Token = token ?? throw new ArgumentNullException(nameof(token));
        }

        public string Token { get; protected set; }

        public AuthenticationTicket Ticket { get; protected set; }

        public void DeserializeTicket(string protectedData)
        {
            Ticket = _secureDataFormat.Unprotect(protectedData);
        }

        public void SetTicket(AuthenticationTicket ticket)
        {
            Ticket = ticket ?? throw new ArgumentNullException(nameof(ticket));
        }
    }
}
