/*
 * One hypermedia link, serialized as href plus method, with the name used only as its key.
 */
using System.ComponentModel;
using ValvoVex.DMZ.WebApi.Models;
using Newtonsoft.Json;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia.Models
{
    public class ResourceLink
    {
        [JsonIgnore]
        public string Name { get; set; }
        public string Href { get; set; }

        /// <summary>
        /// Method is left out of JSON when it equals GET.
        /// </summary>
        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Ignore)]
        [DefaultValue(HttpMethodEnum.GET)]
        public HttpMethodEnum Method { get; set; }
    }
}
