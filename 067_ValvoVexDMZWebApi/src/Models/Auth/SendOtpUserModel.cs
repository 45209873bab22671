/*
 * User part of the send-OTP response, carrying only a masked email under masked_email.
 */
using Newtonsoft.Json;

namespace ValvoVex.DMZ.WebApi.Models.Auth
{
    public class SendOtpUserModel
    {
        [JsonProperty("masked_email")]
        public string MaskedEmail { get; set; }
    }
}
