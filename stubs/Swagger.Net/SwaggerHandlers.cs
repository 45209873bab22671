using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Description;
using System.Web.Http.Routing;
using Newtonsoft.Json;
using Swagger.Net.Annotations;

namespace Swagger.Net.Application
{
    /// <summary>
    /// Answers the document route with the Swagger JSON of the requested version: one operation
    /// per API description the version resolver accepts, then the document filters.
    /// </summary>
    internal sealed class SwaggerDocsHandler : HttpMessageHandler
    {
        private readonly SwaggerDocsConfig _config;

        public SwaggerDocsHandler(SwaggerDocsConfig config)
        {
            _config = config;
        }

        protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            IHttpRouteData routeData = request.GetRouteData();
            string version = routeData?.Values.TryGetValue("apiVersion", out object value) == true ? Convert.ToString(value) : null;
            if (version == null || !_config.VersionInfo.Versions.TryGetValue(version, out Info info))
            {
                return Task.FromResult(request.CreateResponse(HttpStatusCode.NotFound));
            }

            SwaggerDocument document = new SwaggerGenerator(_config).Generate(request, info);
            string json = JsonConvert.SerializeObject(document, Formatting.Indented, new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore });
            var response = new HttpResponseMessage(HttpStatusCode.OK)
            {
                Content = new StringContent(json, Encoding.UTF8, "application/json"),
            };
            return Task.FromResult(response);
        }
    }

    internal sealed class SwaggerGenerator
    {
        private readonly SwaggerDocsConfig _config;

        public SwaggerGenerator(SwaggerDocsConfig config)
        {
            _config = config;
        }

        public SwaggerDocument Generate(HttpRequestMessage request, Info info)
        {
            IApiExplorer explorer = request.GetConfiguration().Services.GetApiExplorer();
            var registry = new SchemaRegistry(_config.CustomMappings, _config.SchemaFilters.Select(f => f()).ToList(), _config.TypeSummary, _config.PropertySummary);
            string root = request.GetRequestContext()?.VirtualPathRoot ?? "/";

            var document = new SwaggerDocument
            {
                info = info,
                host = request.RequestUri.Authority,
                basePath = root,
                schemes = new List<string> { request.RequestUri.Scheme },
                paths = new Dictionary<string, PathItem>(),
                definitions = registry.Definitions,
                securityDefinitions = _config.SecurityDefinitions.Count > 0 ? _config.SecurityDefinitions : null,
            };

            var operationFilters = _config.OperationFilters.Select(f => f()).ToList();
            foreach (ApiDescription description in explorer.ApiDescriptions.OrderBy(d => d.RelativePath, StringComparer.Ordinal))
            {
                if (_config.VersionSupportResolver != null && !_config.VersionSupportResolver(description, info.version))
                {
                    continue;
                }
                bool obsolete = description.ActionDescriptor.GetCustomAttributes<ObsoleteAttribute>().Any();
                if (obsolete && _config.IgnoreObsolete)
                {
                    continue;
                }

                string path = "/" + description.RelativePath.Split('?')[0];
                if (!document.paths.TryGetValue(path, out PathItem pathItem))
                {
                    pathItem = new PathItem();
                    document.paths.Add(path, pathItem);
                }

                Operation operation = CreateOperation(description, registry, obsolete);
                foreach (IOperationFilter filter in operationFilters)
                {
                    filter.Apply(operation, registry, description);
                }

                switch (description.HttpMethod.Method.ToLowerInvariant())
                {
                    case "get": pathItem.get = operation; break;
                    case "put": pathItem.put = operation; break;
                    case "post": pathItem.post = operation; break;
                    case "delete": pathItem.delete = operation; break;
                    case "options": pathItem.options = operation; break;
                    case "head": pathItem.head = operation; break;
                    case "patch": pathItem.patch = operation; break;
                }
            }

            foreach (Func<IDocumentFilter> filter in _config.DocumentFilters)
            {
                filter().Apply(document, registry, explorer);
            }
            return document;
        }

        private Operation CreateOperation(ApiDescription description, SchemaRegistry registry, bool obsolete)
        {
            HttpActionDescriptor action = description.ActionDescriptor;
            var method = (action as ReflectedHttpActionDescriptor)?.MethodInfo;
            var operation = new Operation
            {
                tags = new List<string> { action.ControllerDescriptor.ControllerName },
                operationId = description.GetUniqueID(),
                summary = _config.MethodSummary(method) ?? description.Documentation,
                consumes = description.SupportedRequestBodyFormatters.SelectMany(f => f.SupportedMediaTypes).Select(m => m.MediaType).Distinct().ToList(),
                produces = description.SupportedResponseFormatters.SelectMany(f => f.SupportedMediaTypes).Select(m => m.MediaType).Distinct().ToList(),
                parameters = new List<Parameter>(),
                responses = new Dictionary<string, Response>(),
                deprecated = obsolete ? true : (bool?)null,
            };

            foreach (ApiParameterDescription parameter in description.ParameterDescriptions)
            {
                AddParameters(operation.parameters, parameter, description.RelativePath, registry);
            }

            bool removeDefaults = action.GetCustomAttributes<SwaggerResponseRemoveDefaultsAttribute>().Any()
                || action.ControllerDescriptor.GetCustomAttributes<SwaggerResponseRemoveDefaultsAttribute>().Any();
            if (!removeDefaults)
            {
                Type responseType = description.ResponseDescription.ResponseType ?? description.ResponseDescription.DeclaredType;
                if (responseType == null || responseType == typeof(void))
                {
                    operation.responses["204"] = new Response { description = "No Content" };
                }
                else
                {
                    bool hasBodyType = !typeof(IHttpActionResult).IsAssignableFrom(responseType) && responseType != typeof(HttpResponseMessage);
                    operation.responses["200"] = new Response
                    {
                        description = "OK",
                        schema = hasBodyType ? registry.GetOrRegister(responseType) : null,
                    };
                }
            }

            var attributes = action.ControllerDescriptor.GetCustomAttributes<SwaggerResponseAttribute>()
                .Concat(action.GetCustomAttributes<SwaggerResponseAttribute>());
            foreach (SwaggerResponseAttribute attribute in attributes)
            {
                operation.responses[attribute.StatusCode.ToString()] = new Response
                {
                    description = attribute.Description ?? ((HttpStatusCode)attribute.StatusCode).ToString(),
                    schema = attribute.Type != null && attribute.Type != typeof(void) ? registry.GetOrRegister(attribute.Type) : null,
                };
            }
            return operation;
        }

        private static void AddParameters(IList<Parameter> parameters, ApiParameterDescription description, string relativePath, SchemaRegistry registry)
        {
            Type type = description.ParameterDescriptor?.ParameterType ?? typeof(string);
            if (description.Source == ApiParameterSource.FromBody)
            {
                parameters.Add(new Parameter
                {
                    name = description.Name,
                    @in = "body",
                    required = true,
                    description = description.Documentation,
                    schema = registry.GetOrRegister(type),
                });
                return;
            }

            bool inPath = relativePath.IndexOf("{" + description.Name + "}", StringComparison.OrdinalIgnoreCase) >= 0;
            Type simpleType = Nullable.GetUnderlyingType(type) ?? type;
            bool complex = SchemaRegistry.SimpleSchema(simpleType) == null && !simpleType.IsEnum && !simpleType.IsArray
                && !typeof(System.Collections.IEnumerable).IsAssignableFrom(simpleType);
            if (complex && !inPath)
            {
                foreach (PropertyInfo property in simpleType.GetProperties(BindingFlags.Public | BindingFlags.Instance).Where(p => p.CanWrite))
                {
                    parameters.Add(SimpleParameter(description.Name + "." + property.Name, "query", property.PropertyType, false, null, registry));
                }
                return;
            }

            bool optional = description.ParameterDescriptor?.IsOptional ?? false;
            parameters.Add(SimpleParameter(description.Name, inPath ? "path" : "query", type, inPath || !optional, description.Documentation, registry));
        }

        private static Parameter SimpleParameter(string name, string @in, Type type, bool required, string documentation, SchemaRegistry registry)
        {
            Schema schema = registry.GetOrRegister(type);
            return new Parameter
            {
                name = name,
                @in = @in,
                required = required,
                description = documentation,
                type = schema.type ?? "string",
                format = schema.format,
                items = schema.items,
                @enum = schema.@enum,
            };
        }
    }

    /// <summary>
    /// A plain HTML page naming the document of each version.
    /// </summary>
    internal sealed class SwaggerUiHandler : HttpMessageHandler
    {
        private readonly string _docsRouteTemplate;
        private readonly SwaggerDocsConfig _docsConfig;
        private readonly SwaggerUiConfig _uiConfig;

        public SwaggerUiHandler(string docsRouteTemplate, SwaggerDocsConfig docsConfig, SwaggerUiConfig uiConfig)
        {
            _docsRouteTemplate = docsRouteTemplate;
            _docsConfig = docsConfig;
            _uiConfig = uiConfig;
        }

        protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            var html = new StringBuilder("<!DOCTYPE html><html><head><title>API documentation</title></head><body><h1>API documentation</h1><ul>");
            IEnumerable<Info> versions = _uiConfig.DiscoveryUrlSelector
                ? _docsConfig.VersionInfo.Versions.Values
                : _docsConfig.VersionInfo.Versions.Values.Take(1);
            foreach (Info info in versions)
            {
                string url = "/" + _docsRouteTemplate.Replace("{apiVersion}", info.version);
                html.Append("<li><a href=\"").Append(WebUtility.HtmlEncode(url)).Append("\">")
                    .Append(WebUtility.HtmlEncode(info.title)).Append("</a></li>");
            }
            html.Append("</ul></body></html>");
            var response = new HttpResponseMessage(HttpStatusCode.OK) { Content = new StringContent(html.ToString(), Encoding.UTF8, "text/html") };
            return Task.FromResult(response);
        }
    }
}
