/*
 * Exposes the configured timeout for MFA access tokens.
 */
namespace ValvoVex.DMZ.WebApi.Infrastructure.ConfigSettings
{
    public interface IWebApiConfigurationProvider
    {
        int MfaAccessTokenTimeout { get; }
    }
}
