/*
 * Creates a ticket-token converter from the given SILGlobals and DataProtectorScope values.
 */
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.WebApi.Auth
{
    public interface IValvoVexTicketTokenConverterFactory
    {
        IValvoVexTicketTokenConverter Create(SILGlobals globals, DataProtectorScope scope);
    }
}
