/*
 * Token error body for the multi-factor case: it adds an MFA access token and the supported MFA
 * methods to the base error fields.
 */
using ValvoVex.DMZ.WebApi.Auth.Signon.ErrorHeaders;
using Newtonsoft.Json;

namespace ValvoVex.DMZ.WebApi.Models.Auth
{
    public class RequestTokenMfaError : RequestTokenError
    {
        [JsonProperty("mfa_access_token")]
        public string MfaAccessToken { get; set; }

        [JsonProperty("mfa_supported_methods")]
        public MfaSupportedMethodsHeaderDto MfaSupportedMethods { get; set; }
    }
}
