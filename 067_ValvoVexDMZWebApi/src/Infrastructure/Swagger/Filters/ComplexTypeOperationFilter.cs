/*
 * Tidies the parameters generated for actions that bind complex types. It renames any "id"
 * parameter to "Id", then, for each action parameter, folds query parameters prefixed with that
 * parameter's name and a dot into unprefixed ones. If a named body parameter exists and the
 * action's [FromBody] type has a registered definition, properties whose names match action
 * parameters are removed from that definition and their descriptions are moved onto the matching
 * parameters. Any other action parameter takes the schema's own description when its own
 * description is empty.
 */
namespace ValvoVex.DMZ.WebApi.Infrastructure.Swagger.Filters
{
    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.Linq;
    using System.Web.Http;
    using System.Web.Http.Controllers;

    using global::Swagger.Net;

    [ExcludeFromCodeCoverage]
    public class ComplexTypeOperationFilter : IOperationFilter
    {
        public void Apply(Operation operation, SchemaRegistry schemaRegistry, System.Web.Http.Description.ApiDescription apiDescription)
        {
            if (operation.parameters == null)
            {
                return;
            }

            foreach (var parameter in operation.parameters.Where(p => p.name == "id"))
            {
                parameter.name = "Id";
            }

            var parameters = apiDescription.ActionDescriptor.GetParameters();

            foreach (var parameter in parameters)
            {
                RemoveDuplicatesInQueryParameters(operation, parameter);
            }

            if (!operation.parameters.Where(x => x.@in == "body" && !string.IsNullOrWhiteSpace(x.name)).ToArray().Any())
            {
                return;
            }

            // SingleOrDefault throws if more than one action parameter carries FromBody.
            var fromBodyParameter = parameters.SingleOrDefault(p => p.ParameterBinderAttribute is FromBodyAttribute);
            if (fromBodyParameter == null) return;

            // The lookup uses the short type name, and the definition is shared, so removing
            // properties below changes the body schema for every operation that uses that type.
            if (!schemaRegistry.Definitions.TryGetValue(fromBodyParameter.ParameterType.Name, out var schema))
            {
                return;
            }

            foreach (var apiParameter in parameters)
            {
                // First throws if an action parameter has no operation parameter with the same
                // name, ignoring case.
                var targetParameter = operation.parameters.First(p => string.Equals(p.name, apiParameter.ParameterName, StringComparison.OrdinalIgnoreCase));
                if (schema.properties.ContainsKey(apiParameter.ParameterName))
                {
                    var targetProperty = schema.properties[apiParameter.ParameterName];
                    schema.properties.Remove(apiParameter.ParameterName);
                    CopyDescriptionToParameter(targetParameter, targetProperty.description);
                }
                else
                {
                    CopyDescriptionToParameter(targetParameter, schema.description);
                }
            }
        }

        private static void CopyDescriptionToParameter(Parameter targetParameter, string newDescription)
        {
            // Only fills an empty description and never overwrites an existing one.
            if (string.IsNullOrEmpty(targetParameter.description) && !string.IsNullOrEmpty(newDescription))
            {
                targetParameter.description = newDescription;
            }
        }

        private static void RemoveDuplicatesInQueryParameters(Operation operation, HttpParameterDescriptor actionParameter)
        {
            // ToArray takes a snapshot so that parameters can be removed from the list during the
            // loop.
            foreach (var parameter in operation.parameters.Where(x => x.@in == "query" && !string.IsNullOrWhiteSpace(x.name)).ToArray())
            {
                // For example, with action parameter "filter" and query parameters "filter.Name"
                // and "Name", "filter.Name" is removed and its description fills an empty one on
                // "Name"; if "Name" is absent, "filter.Name" is renamed to "Name".
                if (parameter.name.StartsWith(actionParameter.ParameterName, StringComparison.Ordinal) && parameter.name.Contains("."))
                {
                    var newName = parameter.name.Substring(actionParameter.ParameterName.Length + 1);
                    var originalParameter = operation.parameters.FirstOrDefault(p => string.Equals(p.name, newName, StringComparison.OrdinalIgnoreCase));
                    if (originalParameter != null)
                    {
                        operation.parameters.Remove(parameter);
                        if (string.IsNullOrEmpty(originalParameter.description) && !string.IsNullOrEmpty(parameter.description))
                        {
                            originalParameter.description = parameter.description;
                        }
                    }
                    else
                    {
                        parameter.name = newName;
                    }
                }
            }
        }
    }
}
