/*
 * File model that can act as a hypermedia resource: it adds per-type context data and a dynamic
 * Links object, created empty, to be filled with links.
 */
using System;
using System.Collections.Generic;
using System.Dynamic;
using ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia.Models;

namespace ValvoVex.DMZ.WebApi.Models.Files
{
    public class SimpleFileResourceModel : SimpleFileModel, IResourceModel
    {
        public Dictionary<Type, object> ContextData { get; set; }

        public ExpandoObject Links { get; } = new ExpandoObject();
    }
}
