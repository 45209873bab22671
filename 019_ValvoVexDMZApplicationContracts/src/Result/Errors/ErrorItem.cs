/*
 * One field-level problem. FieldName defaults to empty so it is always serialized, while a null
 * Message or FieldValue is omitted from JSON.
 */
using Newtonsoft.Json;

namespace ValvoVex.DMZ.Application.Contracts.Result.Errors
{
    public class ErrorItem
    {
        public string FieldName { get; set; } = string.Empty;

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public string Message { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public object FieldValue { get; set; }
    }
}
