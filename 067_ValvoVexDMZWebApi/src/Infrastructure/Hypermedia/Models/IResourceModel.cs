using System.Collections.Generic;
using System.Dynamic;
using Newtonsoft.Json;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia.Models
{
    /// <summary>
    /// Defines the minimum structure of a resource model.
    /// </summary>
    public interface IResourceModel
    {
        /// <summary>
        /// Contains links to other resources related to the current one and operations that can be done on them.
        /// </summary>
        [JsonProperty("_links", Order = 1000)]
        ExpandoObject Links { get; }

        /// <summary>
        /// Per-request data keyed by type; JsonIgnore keeps it out of the serialized resource.
        /// </summary>
        [JsonIgnore]
        Dictionary<System.Type, object> ContextData { get; set; }
    }
}
