/*
 * Renames every schema definition in the shared Swagger registry and rewrites the matching $ref
 * strings so they contain no brackets, commas or backticks. Apply rebuilds the definitions
 * dictionary under formatted keys, then walks the definitions, this operation's parameters and its
 * responses through FormatRefs. Because it runs once per operation, keys that are already
 * formatted pass through unchanged.
 */
using System.Linq;
using System.Diagnostics.CodeAnalysis;
using System.Web.Http.Description;
using Swagger.Net;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Swagger.Filters
{
    [ExcludeFromCodeCoverage]
    public class RfcCompliantRefValuesFilter : IOperationFilter
    {
        public void Apply(Operation operation, SchemaRegistry schemaRegistry, ApiDescription apiDescription)
        {
            // Replacing the whole key with itself formatted yields just the formatted key; if two
            // keys format alike, ToDictionary throws.
            var newDefinitions = schemaRegistry.Definitions
                                               .Select(x => new System.Collections.Generic.KeyValuePair<string, Schema>(x.Key.Replace(x.Key, ApplyRFC3986Format(x.Key)), x.Value))
                                               .ToDictionary(x => x.Key, x => x.Value);
            
            // Clearing before re-adding drops the old bracketed keys instead of keeping both
            // spellings.
            schemaRegistry.Definitions.Clear();

            foreach (var newDefinition in newDefinitions)
            {
                schemaRegistry.Definitions.Add(newDefinition);
                FormatRefs(newDefinition.Value);
            }

            if (operation.parameters != null)
            {
                foreach (var parameter in operation.parameters)
                {
                    FormatRefs(parameter.schema);
                }
            }

            // Definition, parameter and response refs are rewritten to the new keys so they still resolve.
            foreach (var response in operation.responses)
            {
                FormatRefs(response.Value.schema);
            }
        }

        /// <summary>
        /// Recurses into array items and property schemas; null schemas end the walk.
        /// </summary>
        private void FormatRefs(Schema schema)
        {
            if (schema == null) return;
            if (schema.@ref != null)
            {
                schema.@ref = ApplyRFC3986Format(schema.@ref);
            }
            FormatRefs(schema.items);
            if (schema.properties != null)
            {
                foreach (var property in schema.properties.Values)
                {
                    FormatRefs(property);
                }
            }
        }

        /// <summary>
        /// Example: "List`1[Foo,Bar]" becomes "List_1_Foo-Bar_".
        /// </summary>
        private string ApplyRFC3986Format(string oldValue)
        {
            return oldValue.Replace("[", "_")
                           .Replace("]", "_")
                           .Replace(",", "-")
                           .Replace("`", "_");
        }
    }
}
