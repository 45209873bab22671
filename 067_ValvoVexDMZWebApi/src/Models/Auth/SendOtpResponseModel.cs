/*
 * Response to sending a one-time password, wrapping the user details under the key user.
 */
using Newtonsoft.Json;

namespace ValvoVex.DMZ.WebApi.Models.Auth
{
    public class SendOtpResponseModel
    {
        [JsonProperty("user")]
        public SendOtpUserModel User { get; set; }
    }
}
