/*
 * A schema filter that strips the "_links" property from each generated schema, which leaves
 * hypermedia links out of the documented models.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using Swagger.Net;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Swagger.Filters
{
    [ExcludeFromCodeCoverage]
    public class IgnoreHypermediaPropertiesSchemaFilter : ISchemaFilter
    {
        public void Apply(Schema schema, SchemaRegistry schemaRegistry, Type type)
        {
            string[] ignoreProperties =
            {
                "_links"
            };

            foreach (string ignorePropertyName in ignoreProperties)
            {
                // A schema may have no properties map at all, so it is checked for null before the
                // lookup.
                if (schema.properties != null && schema.properties.ContainsKey(ignorePropertyName))
                {
                    schema.properties.Remove(ignorePropertyName);
                }
            }
        }
    }
}
