/*
 * Paged collection model that carries hypermedia links, with first, last, next and prev
 * transitions computed by the page operations.
 */
using System;
using System.Collections.Generic;
using System.Dynamic;
using ValvoVex.DMZ.WebApi.Models.Collection;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia.Models
{
    [TransitionsTo("first", typeof(FirstPageOperation))]
    [TransitionsTo("last", typeof(LastPageOperation))]
    [TransitionsTo("next", typeof(NextPageOperation))]
    [TransitionsTo("prev", typeof(PreviousPageOperation))]
    public class PagedResourceModel<T> : PagedModel<T>, IResourceModel
    {
        public Dictionary<Type, Object> ContextData { get; set; }
        /// <summary>
        /// Starts empty for each instance; the link processor fills it.
        /// </summary>
        public ExpandoObject Links { get; } = new ExpandoObject();
    }

}
