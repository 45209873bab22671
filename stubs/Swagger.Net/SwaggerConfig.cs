using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Web.Http;
using System.Web.Http.Description;
using System.Xml.Linq;
using Swagger.Net;

namespace Swagger.Net.Application
{
    public enum DocExpansion
    {
        None,
        List,
        Full,
    }

    /// <summary>
    /// The versions a document can be asked for, each with its title.
    /// </summary>
    public class VersionInfoBuilder
    {
        internal IDictionary<string, Info> Versions { get; } = new Dictionary<string, Info>(StringComparer.OrdinalIgnoreCase);

        public Info Version(string version, string title)
        {
            var info = new Info { version = version, title = title };
            Versions[version] = info;
            return info;
        }
    }

    /// <summary>
    /// What goes into the documents: versions, filters, type mappings, API key scheme, XML
    /// comments.
    /// </summary>
    public class SwaggerDocsConfig
    {
        private readonly Dictionary<string, string> _xmlComments = new Dictionary<string, string>(StringComparer.Ordinal);

        internal Func<ApiDescription, string, bool> VersionSupportResolver { get; private set; }
        private Action<VersionInfoBuilder> _configureVersions;
        private VersionInfoBuilder _versionInfo;

        /// <summary>
        /// The versions, built on first use (the callback may read the API explorer, which needs
        /// the finished Web API configuration).
        /// </summary>
        internal VersionInfoBuilder VersionInfo
        {
            get
            {
                if (_versionInfo == null)
                {
                    var builder = new VersionInfoBuilder();
                    _configureVersions?.Invoke(builder);
                    _versionInfo = builder;
                }
                return _versionInfo;
            }
        }
        internal List<Func<IDocumentFilter>> DocumentFilters { get; } = new List<Func<IDocumentFilter>>();
        internal List<Func<ISchemaFilter>> SchemaFilters { get; } = new List<Func<ISchemaFilter>>();
        internal List<Func<IOperationFilter>> OperationFilters { get; } = new List<Func<IOperationFilter>>();
        internal Dictionary<Type, Func<Schema>> CustomMappings { get; } = new Dictionary<Type, Func<Schema>>();
        internal Dictionary<string, SecurityScheme> SecurityDefinitions { get; } = new Dictionary<string, SecurityScheme>();
        internal bool IgnoreObsolete { get; private set; }

        public void MultipleApiVersions(Func<ApiDescription, string, bool> versionSupportResolver, Action<VersionInfoBuilder> configure)
        {
            VersionSupportResolver = versionSupportResolver;
            _configureVersions = configure;
            _versionInfo = null;
        }

        public void ApiKey(string name, string @in, string description, IDictionary<string, object> vendorExtensions = null)
        {
            SecurityDefinitions[name] = new SecurityScheme { type = "apiKey", name = name, @in = @in, description = description };
        }

        public void DocumentFilter<TFilter>() where TFilter : IDocumentFilter, new()
        {
            DocumentFilters.Add(() => new TFilter());
        }

        public void SchemaFilter<TFilter>() where TFilter : ISchemaFilter, new()
        {
            SchemaFilters.Add(() => new TFilter());
        }

        public void OperationFilter<TFilter>() where TFilter : IOperationFilter, new()
        {
            OperationFilters.Add(() => new TFilter());
        }

        public void IgnoreObsoleteActions()
        {
            IgnoreObsolete = true;
        }

        public void MapType<T>(Func<Schema> factory)
        {
            CustomMappings[typeof(T)] = factory;
        }

        /// <summary>
        /// Reads the summaries of a compiler XML documentation file; a file that is not there adds
        /// nothing.
        /// </summary>
        public void IncludeXmlComments(string filePath)
        {
            string path = File.Exists(filePath) ? filePath : filePath.Replace('\\', Path.DirectorySeparatorChar);
            if (!File.Exists(path))
            {
                return;
            }
            foreach (XElement member in XDocument.Load(path).Descendants("member"))
            {
                string name = (string)member.Attribute("name");
                string summary = member.Element("summary")?.Value;
                if (name != null && !string.IsNullOrWhiteSpace(summary))
                {
                    _xmlComments[name] = string.Join(" ", summary.Split(new[] { ' ', '\r', '\n', '\t' }, StringSplitOptions.RemoveEmptyEntries));
                }
            }
        }

        internal string TypeSummary(Type type)
        {
            return _xmlComments.TryGetValue("T:" + type.FullName, out string text) ? text : null;
        }

        internal string PropertySummary(PropertyInfo property)
        {
            return _xmlComments.TryGetValue("P:" + property.DeclaringType.FullName + "." + property.Name, out string text) ? text : null;
        }

        internal string MethodSummary(MethodInfo method)
        {
            if (method == null)
            {
                return null;
            }
            string key = "M:" + method.DeclaringType.FullName + "." + method.Name;
            return _xmlComments.Where(c => c.Key == key || c.Key.StartsWith(key + "(", StringComparison.Ordinal)).Select(c => c.Value).FirstOrDefault();
        }
    }

    public class SwaggerUiConfig
    {
        internal bool DiscoveryUrlSelector { get; private set; }
        internal Application.DocExpansion Expansion { get; private set; } = Application.DocExpansion.None;

        public void EnableDiscoveryUrlSelector()
        {
            DiscoveryUrlSelector = true;
        }

        public void DocExpansion(Application.DocExpansion docExpansion)
        {
            Expansion = docExpansion;
        }
    }

    public class SwaggerEnabledConfiguration
    {
        private readonly HttpConfiguration _httpConfig;
        private readonly string _routeTemplate;
        private readonly SwaggerDocsConfig _docsConfig;

        internal SwaggerEnabledConfiguration(HttpConfiguration httpConfig, string routeTemplate, SwaggerDocsConfig docsConfig)
        {
            _httpConfig = httpConfig;
            _routeTemplate = routeTemplate;
            _docsConfig = docsConfig;
        }

        /// <summary>
        /// A plain page at the document route + "/ui" that links each version's document.
        /// </summary>
        public void EnableSwaggerUi(Action<SwaggerUiConfig> configure)
        {
            var uiConfig = new SwaggerUiConfig();
            configure?.Invoke(uiConfig);
            _httpConfig.Routes.MapHttpRoute(
                "swagger_ui" + _routeTemplate,
                _routeTemplate.TrimEnd('/') + "/ui",
                null,
                null,
                new SwaggerUiHandler(_routeTemplate, _docsConfig, uiConfig));
        }
    }
}

namespace System.Web.Http
{
    using Swagger.Net.Application;

    public static class SwaggerHttpConfigurationExtensions
    {
        /// <summary>
        /// Serves the Swagger 2.0 JSON document of a version at routeTemplate (its {apiVersion}
        /// value names the version).
        /// </summary>
        public static SwaggerEnabledConfiguration EnableSwagger(this HttpConfiguration httpConfig, string routeTemplate, Action<SwaggerDocsConfig> configure)
        {
            var docsConfig = new SwaggerDocsConfig();
            configure?.Invoke(docsConfig);
            httpConfig.Routes.MapHttpRoute(
                "swagger_docs" + routeTemplate,
                routeTemplate,
                null,
                null,
                new SwaggerDocsHandler(docsConfig));
            return new SwaggerEnabledConfiguration(httpConfig, routeTemplate, docsConfig);
        }
    }
}
