/*
 * Declares a two-way conversion between OWIN authentication tickets and string tokens.
 */
using Microsoft.Owin.Security;

namespace ValvoVex.DMZ.WebApi.Auth
{
    public interface IValvoVexTicketTokenConverter
    {
        string GetTokenFromTicket(AuthenticationTicket ticket);
        AuthenticationTicket GetTicketFromToken(string refreshToken);
    }
}
