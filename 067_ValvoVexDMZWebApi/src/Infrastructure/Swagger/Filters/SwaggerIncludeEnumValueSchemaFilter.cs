/*
 * The counterpart of the exclude filter: for each property marked with
 * SwaggerIncludeEnumValueAttribute, the property's enum list is cut down to only the attributes'
 * values.
 */
using System;
using System.Linq;
using System.Reflection;
using Swagger.Net;
using ValvoVex.DMZ.WebApi.Infrastructure.Attributes;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Swagger.Filters
{
    public class SwaggerIncludeEnumValueSchemaFilter : ISchemaFilter
    {
        public void Apply(Schema schema, SchemaRegistry schemaRegistry, Type type)
        {
            foreach (var propInfo in type.GetProperties())
            {
                var attributes = propInfo.GetCustomAttributes(typeof(SwaggerIncludeEnumValueAttribute));

                if (attributes.Any())
                {
                    // Despite its name, this list holds the values to keep.
                    var listOfValuesToExclude = attributes.Select(x => ((SwaggerIncludeEnumValueAttribute)x).Value.ToString())
                                                          .ToList();
                    // The key is derived the same way as in the exclude filter, "Status" becoming
                    // "status", and the lookup throws if the schema has no such key.
                    var currentSchema = schema.properties[char.ToLowerInvariant(propInfo.Name[0]) + propInfo.Name.Substring(1)];

                    // Listed values that are not already in the schema's enum list are not added,
                    // so if none match, the list ends up empty.
                    currentSchema.@enum = currentSchema.@enum.Where(x => listOfValuesToExclude.Contains(x))
                                                               .ToList();
                }
            }
        }
    }
}
