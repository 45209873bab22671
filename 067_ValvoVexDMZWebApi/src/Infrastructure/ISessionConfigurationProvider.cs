/*
 * Configured timeouts for access tokens, refresh tokens and sessions, with sessions in minutes.
 */
namespace ValvoVex.DMZ.WebApi.Infrastructure
{
    public interface ISessionConfigurationProvider
    {
        int AccessTokenTimeout { get; }

        int RefreshTokenTimeout { get; }

        int SessionTimeout { get; }
    }
}
