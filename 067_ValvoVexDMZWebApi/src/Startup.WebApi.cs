using System.Web.Http;
using System.Web.Http.ExceptionHandling;
using ValvoVex.DMZ.WebApi.Infrastructure.ExceptionHandling;
using ValvoVex.DMZ.WebApi.Infrastructure.Swagger;

namespace ValvoVex.DMZ.WebApi
{
    public partial class Startup
    {
        /// <summary>
        /// Web API of the REST interface: attribute routes under api/v{version:apiVersion}/, the
        /// catch-all 404 route after all others, JSON only, Web API CORS where the registry asks for it,
        /// exceptions passed on to the OWIN exception middleware, and the Swagger documents.
        /// </summary>
        private HttpConfiguration ConfigureWebApi()
        {
            var config = new HttpConfiguration();

            config.MapHttpAttributeRoutes(BuildVersionConstraintResolver());

            ConfigureMediaFormatters(config);
            _corsConfiguration.ConfigureHttpForCors(config);
            config.Services.Replace(typeof(IExceptionHandler), new ValvoVexApiExceptionHandler());

            SwaggerConfiguration.Configure(config);
            // Last, so that it answers only the api paths no route above matched.
            RegisterErrorControllerRoute(config);
            return config;
        }
    }
}
