using ValvoVex.DMZ.ClassLib;
using Microsoft.Owin.Security;
using Microsoft.Owin.Security.DataHandler;

namespace ValvoVex.DMZ.WebApi.Auth
{
    /// <summary>
    /// Converters that write a ticket as a token of one scope (TicketDataFormat over
    /// ValvoVexDataProtector) and read it back.
    /// </summary>
    public class ValvoVexTicketTokenConverterFactory : IValvoVexTicketTokenConverterFactory
    {
        public IValvoVexTicketTokenConverter Create(SILGlobals globals, DataProtectorScope scope)
        {
            return new ValvoVexTicketTokenConverter(new TicketDataFormat(new ValvoVexDataProtector(globals, scope)));
        }
    }

    public class ValvoVexTicketTokenConverter : IValvoVexTicketTokenConverter
    {
        private readonly ISecureDataFormat<AuthenticationTicket> _format;

        public ValvoVexTicketTokenConverter(ISecureDataFormat<AuthenticationTicket> format)
        {
            _format = format;
        }

        public string GetTokenFromTicket(AuthenticationTicket ticket)
        {
            return _format.Protect(ticket);
        }

        /// <summary>
        /// Null for a token this scope did not write.
        /// </summary>
        public AuthenticationTicket GetTicketFromToken(string refreshToken)
        {
            return _format.Unprotect(refreshToken);
        }
    }
}
