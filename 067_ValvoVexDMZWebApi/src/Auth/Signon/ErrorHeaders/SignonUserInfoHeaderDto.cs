/*
 * Organization id for the user-info header, serialized as org_id in JSON and in GetModel.
 */
using Newtonsoft.Json;

namespace ValvoVex.DMZ.WebApi.Auth.Signon.ErrorHeaders
{
    public class SignonUserInfoHeaderDto
    {
        [JsonProperty("org_id")]
        public int OrgId { get; set; }

        public object GetModel()
        {
            return new { org_id = OrgId };
        }
    }
}
