/*
 * Adds a "transfer-token" security requirement to every documented operation unless the action's
 * filter pipeline contains an OverrideAuthorizationAttribute, in which case the operation is left
 * unchanged.
 */
namespace ValvoVex.DMZ.WebApi.Infrastructure.Swagger.Filters
{
    using System.Collections.Generic;
    using System.Diagnostics.CodeAnalysis;
    using System.Linq;
    using System.Web.Http;
    using System.Web.Http.Description;

    using global::Swagger.Net;

    [ExcludeFromCodeCoverage]
    public class AssignTokenSecurityRequirements : IOperationFilter
    {
        public void Apply(Operation operation, SchemaRegistry schemaRegistry, ApiDescription apiDescription)
        {
            // The pipeline holds every filter the action receives, not only attributes on the
            // method itself, so an override declared at a wider scope also exempts the action.
            var hasOverride = apiDescription.ActionDescriptor.GetFilterPipeline().Select(f => f.Instance).OfType<OverrideAuthorizationAttribute>().Any();

            if (hasOverride)
            {
                return;
            }

            if (operation.security == null)
            {
                // Created only when absent; an existing list is kept and the token requirement is
                // appended after any entries already in it.
                operation.security = new List<IDictionary<string, IEnumerable<string>>>();
            }

            // The empty list means the scheme is required with no scopes.
            var token = new Dictionary<string, IEnumerable<string>>
            {
                { "transfer-token", new List<string>() },
            };

            operation.security.Add(token);
        }
    }
}
