using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.WebApi.Auth
{
    public interface IMOVEitTicketTokenConverterFactory
    {
        /// <summary>
        /// Builds a converter bound to the given globals and token scope.
        /// </summary>
        IMOVEitTicketTokenConverter Create(SILGlobals globals, DataProtectorScope scope);
    }
}
