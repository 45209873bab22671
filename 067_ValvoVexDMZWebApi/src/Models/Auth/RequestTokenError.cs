/*
 * JSON body for a failed token request, using the snake_case keys error, error_code and
 * error_description.
 */
using Newtonsoft.Json;

namespace ValvoVex.DMZ.WebApi.Models.Auth
{
    public class RequestTokenError
    {
        [JsonProperty("error")]
        public string Error { get; set; }

        [JsonProperty("error_code")]
        public int ErrorCode { get; set; }

        [JsonProperty("error_description")]
        public string ErrorDescription { get; set; }
    }
}
