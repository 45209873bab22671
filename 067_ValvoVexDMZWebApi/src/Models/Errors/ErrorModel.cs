/*
 * Error body with a detail, a title and an optional error code; CreateNotFoundError fills in the
 * title from ErrorTitles.
 */
using System.ComponentModel;
using System.Net;
using Newtonsoft.Json;

namespace ValvoVex.DMZ.WebApi.Models.Errors
{
    public class ErrorModel
    {
        public string Detail { get; set; }

        /// <summary>
        /// Because of DefaultValue 0 combined with Ignore handling, an ErrorCode of 0 is left out
        /// of the JSON.
        /// </summary>
        [DefaultValue(0)]
        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Ignore)]
        public int ErrorCode { get; set; }

        public string Title { get; set; }

        public static ErrorModel CreateNotFoundError(string errorDescription)
        {
            return new ErrorModel { Detail = errorDescription, Title = ErrorTitles.GetTitle(HttpStatusCode.NotFound) };
        }
    }
}
