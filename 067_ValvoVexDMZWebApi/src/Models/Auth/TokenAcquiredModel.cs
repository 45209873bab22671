/*
 * JSON body returned when a token is issued, serialized with OAuth-style snake_case keys.
 */
using System;
using Newtonsoft.Json;

namespace ValvoVex.DMZ.WebApi.Models.Auth
{
    public class TokenAcquiredModel
    {
        [JsonProperty("access_token")]
        public string AccessToken { get; set; }

        [JsonProperty("token_type")]
        public string TokenType { get; set; }

        [JsonProperty("expires_in")]
        public int ExpiresIn { get; set; }

        [JsonProperty("refresh_token")]
        public string RefreshToken { get; set; }

        [JsonProperty("mfa_trust_device_token")]
        public string MfaTrustDeviceToken { get; set; }

        /// <summary>
        /// This property is not nullable, so unless it is set it serializes as DateTime.MinValue.
        /// </summary>
        [JsonProperty("mfa_trust_device_token_expire_date")]
        public DateTime MfaTrustDeviceTokenExpireDate { get; set; }
    }
}
