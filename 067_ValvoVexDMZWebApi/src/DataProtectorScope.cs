/*
 * Token kinds used to scope data protection: access, refresh or MFA.
 */
namespace ValvoVex.DMZ.WebApi
{
    public enum DataProtectorScope
    {
        AccessToken,
        RefreshToken,
        MfaAccessToken
    }
}
