using Newtonsoft.Json;

namespace ValvoVex.DMZ.WebApi.Auth.Signon.ErrorHeaders
{
    public class MfaSupportedMethodsHeaderDto
    {
        [JsonProperty("authenticator")]
        public bool IsMfaAuthenticatorEnabled { get; set; }

        [JsonProperty("email")]
        public bool IsMfaEmailEnabled { get; set; }
    }
}
