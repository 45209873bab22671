/*
 * A Swagger document filter that hides the routes of disabled features. For each API description
 * it reads IgnoreApiDocumentUnlessFeatureAttribute from the controller and from the action. It
 * checks each attribute's feature separately, so any one disabled feature removes the route.
 */
using System.Diagnostics.CodeAnalysis;
using System.Web.Http.Description;
using Swagger.Net;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Crosscutting.Contracts;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Swagger.Filters
{
    [ExcludeFromCodeCoverage]
    public class IgnoreApiDocumentUnlessFeatureFilter : IDocumentFilter
    {
        public void Apply(SwaggerDocument swaggerDoc, SchemaRegistry schemaRegistry, IApiExplorer apiExplorer)
        {
            foreach (var apiDescription in apiExplorer.ApiDescriptions)
            {
                var controllerAttributes = apiDescription.ActionDescriptor.ControllerDescriptor.GetCustomAttributes<IgnoreApiDocumentUnlessFeatureAttribute>();
                foreach (var controllerAttribute in controllerAttributes)
                {
                    RemoveFromDocs(controllerAttribute.FeatureName, apiDescription, swaggerDoc);
                }

                var actionAttributes = apiDescription.ActionDescriptor.GetCustomAttributes<IgnoreApiDocumentUnlessFeatureAttribute>();
                foreach (var actionAttribute in actionAttributes)
                {
                    RemoveFromDocs(actionAttribute.FeatureName, apiDescription, swaggerDoc);
                }
            }
        }

        private void RemoveFromDocs(string featureName, ApiDescription apiDescription, SwaggerDocument swaggerDoc)
        {
            // The service is resolved from the static IoC container on every call.
            var featureDiscoveryService = SILGlobals.IocContainer.GetInstance<IFeatureDiscoveryService>();

            if (!featureDiscoveryService.IsFeatureEnabled(featureName))
            {
                //Build the key so we can find this url
                string path = "/" + apiDescription.Route.RouteTemplate.TrimEnd('/');
                path = path.Replace("{version}", swaggerDoc.info.version);

                //Remove it
                swaggerDoc.paths.Remove(path);
            }
        }
    }
}
