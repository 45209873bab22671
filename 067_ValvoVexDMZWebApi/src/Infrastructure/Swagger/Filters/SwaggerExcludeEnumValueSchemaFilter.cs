/*
 * A schema filter that drops enum values from documented properties. For each property of the type
 * that carries SwaggerExcludeEnumValueAttribute, the string form of every attribute's Value is
 * removed from that property's enum list.
 */
using System;
using System.Linq;
using System.Reflection;
using Swagger.Net;
using ValvoVex.DMZ.WebApi.Infrastructure.Attributes;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Swagger.Filters
{
    public class SwaggerExcludeEnumValueSchemaFilter : ISchemaFilter
    {
        public void Apply(Schema schema, SchemaRegistry schemaRegistry, Type type)
        {
            foreach (var propInfo in type.GetProperties())
            {
                var attributes = propInfo.GetCustomAttributes(typeof(SwaggerExcludeEnumValueAttribute));

                if (attributes.Any())
                {
                    var listOfValuesToExclude = attributes.Select(x => ((SwaggerExcludeEnumValueAttribute)x).Value.ToString())
                                                          .ToList();
                    // The schema key is the property name with its first letter lowercased, so
                    // "Status" becomes "status". The lookup throws KeyNotFoundException if the
                    // schema uses any other name.
                    var currentSchema = schema.properties[char.ToLowerInvariant(propInfo.Name[0]) + propInfo.Name.Substring(1)];

                    // Matching compares strings, so Value.ToString() must equal the enum entries
                    // exactly as the schema lists them.
                    currentSchema.@enum = currentSchema.@enum.Where(x => !listOfValuesToExclude.Contains(x))
                                                             .ToList();
                }
            }
        }
    }
}
