/*
 * Bootstraps the OWIN-hosted Web API by building and verifying a SimpleInjector container,
 * configuring Web API, then assembling the OWIN pipeline in a fixed order: exception middleware,
 * CORS, custom authentication, the OAuth token server, bearer-token validation, session, and Web
 * API last. The one container is shared by filters, the exception logger, the OAuth providers and
 * the access-token format. It is also placed in a static so code running outside the OWIN pipeline
 * can resolve services.
 */
using System;
using System.Linq.Expressions;
using System.Web;
using System.Web.Cors;
using System.Web.Http;
using System.Web.Http.Cors;
using System.Web.Http.ExceptionHandling;
using System.Web.Http.Filters;
using System.Web.Http.Routing;
using FeatureToggle.Core.Fluent;
using ValvoVex.DMZ.Application.Contracts.IoC;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.WebApi.Auth;
using ValvoVex.DMZ.WebApi.Infrastructure;
using ValvoVex.DMZ.WebApi.Infrastructure.ActionFilters;
using ValvoVex.DMZ.WebApi.Infrastructure.ExceptionHandling;
using ValvoVex.DMZ.WebApi.Infrastructure.Features;
using ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia;
using ValvoVex.DMZ.WebApi.Infrastructure.IoC;
using ValvoVex.DMZ.WebApi.Infrastructure.Middlewares;
using Microsoft.Owin;
using Microsoft.Owin.Security.DataHandler;
using Microsoft.Owin.Security.OAuth;
using Microsoft.Web.Http.Routing;
using Newtonsoft.Json.Serialization;
using Owin;

namespace ValvoVex.DMZ.WebApi
{
    public partial class Startup
    {
        /// <summary>
        /// Held per Startup instance so Configuration can add its CORS middleware ahead of
        /// authentication.
        /// </summary>
        private readonly CorsConfiguration _corsConfiguration = new CorsConfiguration();

        public void Configuration(IAppBuilder app)
        {
            SimpleInjectorContainer container = ConfigureContainer();
            HttpConfiguration config = ConfigureWebApi();

            // Done before Verify so the registrations this adds are checked along with the rest.
            SimpleInjectorCurrentHttpRequestProvider.EnableHttpMessageTracking(container, config);
            container.RegisterWebApiControllers(config);

            container.Verify();

            RegisterGlobalFilters(config, container);
            RegisterExceptionLogger(config, container);

            // From here Web API resolves controllers and their dependencies from the container.
            config.DependencyResolver = container.GetResolver();

            var logger = container.GetInstance<ILogger>();
            // OWIN runs middleware in registration order, so adding this first lets it wrap every
            // later stage, including authentication and Web API.
            app.UseValvoVexExceptionMiddleware(logger);

            _corsConfiguration.ConfigureAppForCors(app);

            app.UseValvoVexAuthenticationMiddleware();

            OAuthAuthorizationServerOptions oauthOptions = ConfigureAuth(container);
            // Issues tokens at /Token; the bearer middleware below reads them with a format built
            // the same way, which is what lets issued tokens be read back.
            app.UseOAuthAuthorizationServer(oauthOptions);

            app.UseOAuthBearerAuthentication(new OAuthBearerAuthenticationOptions
            {
                AccessTokenFormat = SetupAccessTokenFormat(container)
            });

            app.UseValvoVexSession(container);
            // Added last so requests reach controllers only after authentication and session have
            // run.
            app.UseWebApi(config);

            StoreContainerReferenceForNonOwinApp(container);
        }

        private static SimpleInjectorContainer ConfigureContainer()
        {
            var container = new SimpleInjectorContainer();
            DependencyRegistration.RegisterDependencies(container);

            AutoMapperConfiguration.Configure();
            return container;
        }

        private OAuthAuthorizationServerOptions ConfigureAuth(IIocContainer container)
        {
            // The timeout is in minutes, so a value of 30 gives tokens a 30-minute lifetime.
            int accessTokenTimeout = container.GetInstance<ISessionConfigurationProvider>().AccessTokenTimeout;
            return new OAuthAuthorizationServerOptions
            {
                AllowInsecureHttp = false,
                AccessTokenFormat = SetupAccessTokenFormat(container),
                TokenEndpointPath = new PathString("/Token"),
                AccessTokenExpireTimeSpan = TimeSpan.FromMinutes(accessTokenTimeout),
                Provider = new ValvoVexAuthorizationServerProvider(container),
                RefreshTokenProvider = new ValvoVexRefreshTokenProvider(container),
            };
        }

        private static void RegisterErrorControllerRoute(HttpConfiguration config)
        {
            // The wildcard matches any api/ path, so it must come after the real routes; routes
            // are tried in order and an earlier catch-all would hide them.
            config.Routes.MapHttpRoute(
                name: "Error404CatchAll",
                routeTemplate: "api/{*url}",
                defaults: new {controller = "Error", action = "Handle404"}
            );
        }

        private static void RegisterExceptionLogger(HttpConfiguration config, IIocContainer container)
        {
            var apiExceptionLogger = container.GetInstance<ValvoVexApiExceptionLogger>();
            // Replaces the default IExceptionLogger service with the container-built logger.
            config.Services.Replace(typeof(IExceptionLogger), apiExceptionLogger);
        }

        private static void RegisterGlobalFilters(HttpConfiguration config, IIocContainer container)
        {
            // A global AuthorizeAttribute makes every action require an authenticated caller
            // unless the action opts out.
            config.Filters.Add(new AuthorizeAttribute());
            // The toggle is read once at startup, so changing it needs a restart to add or drop
            // the filter.
            if (Is<HypermediaFeature>.Enabled)
            {
                config.Filters.Add(new HypermediaResponseEnhancerAttribute());
            }

            config.Filters.Add(new SanitizeModelStringsFilterAttribute());
            // Resolved from the container, unlike the other filters, so it can receive injected
            // dependencies.
            var modelValidationFilterAttribute = container.GetInstance<ModelValidationFilterAttribute>();
            config.Filters.Add(modelValidationFilterAttribute);
            config.Filters.Add(new PatchOverpostingFilterAttribute());
        }

        private static DefaultInlineConstraintResolver BuildVersionConstraintResolver()
        {
            var resolver = new DefaultInlineConstraintResolver();
            // Lets route templates use an {name:apiVersion} inline constraint.
            resolver.ConstraintMap.Add("apiVersion", typeof(ApiVersionRouteConstraint));
            return resolver;
        }

        private static void ConfigureMediaFormatters(HttpConfiguration config)
        {
            var jsonFormatter = config.Formatters.JsonFormatter;
            jsonFormatter.SerializerSettings.ContractResolver = new HypermediaFeatureContractResolver();
            jsonFormatter.SerializerSettings.Converters.Add(
                new Newtonsoft.Json.Converters.StringEnumConverter()
            );
            // Clearing removes the XML and form formatters; the JSON formatter was captured above
            // and re-added, so JSON is the only supported format.
            config.Formatters.Clear();
            config.Formatters.Add(jsonFormatter);
        }

        private static Microsoft.Owin.Security.ISecureDataFormat<Microsoft.Owin.Security.AuthenticationTicket> SetupAccessTokenFormat(
            IIocContainer container)
        {
            return new TicketDataFormat(
                new ValvoVexDataProtector(container.GetInstance<SILGlobals>(),
                    DataProtectorScope.AccessToken));
        }

        private static void StoreContainerReferenceForNonOwinApp(IIocContainer container)
        {
            // A static reference; later code reading it gets this same container.
            SILGlobals.IocContainer = container;
        }
    }
}
