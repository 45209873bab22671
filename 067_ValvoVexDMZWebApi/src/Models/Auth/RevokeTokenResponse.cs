/*
 * JSON body for a token revocation, holding a single message string.
 */
using Newtonsoft.Json;

namespace ValvoVex.DMZ.WebApi.Models.Auth
{
    public class RevokeTokenResponse
    {
        [JsonProperty("message")]
        public string Message { get; set; }
    }
}
