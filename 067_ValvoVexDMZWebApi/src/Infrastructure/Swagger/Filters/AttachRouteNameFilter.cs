/*
 * Overwrites each operation's operationId with the unique ID Web API builds for its
 * ApiDescription, replacing any id already assigned.
 */
namespace ValvoVex.DMZ.WebApi.Infrastructure.Swagger.Filters
{
    using System.Diagnostics.CodeAnalysis;
    using System.Web.Http.Description;

    using global::Swagger.Net;

    [ExcludeFromCodeCoverage]
    public class AttachRouteNameFilter : IOperationFilter
    {
        public void Apply(Operation operation, SchemaRegistry schemaRegistry, ApiDescription apiDescription)
        {
            operation.operationId = apiDescription.GetUniqueID();
        }
    }
}
