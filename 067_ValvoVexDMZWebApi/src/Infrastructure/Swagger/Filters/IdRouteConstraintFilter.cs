/*
 * A Swagger operation filter that tidies parameter lists. For operations that have parameters, it
 * first removes duplicated entries. It then marks as path parameters those whose names match a key
 * in the route's constraints, compared without regard to case.
 */
using System;
using System.Linq;
using System.Diagnostics.CodeAnalysis;
using Swagger.Net;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Swagger.Filters
{
    [ExcludeFromCodeCoverage]
    public class IdRouteConstraintFilter : IOperationFilter
    {
        public void Apply(Operation operation, SchemaRegistry schemaRegistry, System.Web.Http.Description.ApiDescription apiDescription)
        {
            if (operation.parameters == null)
            {
                return;
            }

            RemoveDuplicates(operation);
            ApplyRouteConstraints(operation, apiDescription);
        }

        private static void ApplyRouteConstraints(Operation operation, System.Web.Http.Description.ApiDescription apiDescription)
        {
            foreach (var routeConstraint in apiDescription.Route.Constraints)
            {
                // Only the first matching parameter is set to "path".
                var param = operation.parameters.FirstOrDefault(p =>
                            string.Equals(p.name, routeConstraint.Key, StringComparison.OrdinalIgnoreCase));
                if (param != null)
                    param.@in = "path";
            }
        }

        private static void RemoveDuplicates(Operation operation)
        {
            // For each name with more than one entry, only the first entry is removed: two copies
            // leave one, three leave two. Names are grouped with case-sensitive comparison, unlike
            // the constraint match. ToList materializes the selection before removal so the list
            // is not changed while it is being enumerated.
            foreach (var parameter in operation.parameters.GroupBy(p => p.name).Where(grp => grp.Count() > 1)
                                                          .Select(grp => grp.First())
                                                          .ToList())
            {
                operation.parameters.Remove(parameter);
            }
        }
    }
}
