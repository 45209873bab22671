using System;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Linq;
using System.Web.Http;
using ValvoVex.DMZ.WebApi.Infrastructure.Swagger.Filters;
using Microsoft.Owin;
using Swagger.Net.Application;
using Microsoft.Web.Http.Description;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Swagger
{
  /// <summary>
  /// Configure Swagger API documentation and test suite support.
  /// </summary>
  /// <remarks>
  /// Ignoring from code coverage because the methods will only be used during the Swagger development.
  /// </remarks>
  [ExcludeFromCodeCoverage]
  public class SwaggerConfiguration
  {
    /// <summary>
    /// Inject the Swagger provider into the HttpConfiguration.
    /// </summary>
    /// <param name="httpConfig">
    /// The <see cref="HttpConfiguration"/> object.
    /// </param>
    public static void Configure(HttpConfiguration httpConfig)
    {
      // Format "V" names each group by its major version, for example 1.0 becomes "1". The Swagger
      // route's {apiVersion} and the selector below compare against that name.
      // SubstituteApiVersionInUrl puts the concrete version into documented paths.
      var apiExplorer = httpConfig.AddVersionedApiExplorer(
        options =>
        {
          options.GroupNameFormat = "V";
          options.SubstituteApiVersionInUrl = true;
        });

      httpConfig.EnableSwagger(
        "api/v{apiVersion}/swagger",
        swagger =>
        {
          // An action belongs to a document only when its group name equals the requested version,
          // ignoring case.
          swagger.MultipleApiVersions(
            (apiDescription, version) => string.Equals(apiDescription.GetGroupName(), version, StringComparison.OrdinalIgnoreCase),
            info =>
            {
              // ApiDescriptions holds one group per API version, so each version gets its own
              // document.
              foreach (var group in apiExplorer.ApiDescriptions)
              {
                info.Version(group.Name, $"ValvoVex Transfer API {group.ApiVersion}");
              }
            });

          ConfigureTokenAuthentication(swagger);

          RegisterXmlDocFiles(swagger);

          // Hide login/logout & other ValvoVex.DMZ.WebApi endpoints in Swagger's API description
          swagger.DocumentFilter<AuthenticationEndpointDocumentFilter>();

          swagger.DocumentFilter<IgnoreApiDocumentUnlessFeatureFilter>();

          swagger.DocumentFilter<SortByTagsDocumentFilter>();

          // KnownType Attribute conflicts with Swagger response, hide property instead
          swagger.SchemaFilter<IgnoreHypermediaPropertiesSchemaFilter>();

          // Use data models in Swagger
          swagger.OperationFilter<ComplexTypeOperationFilter>();

          // Apply constrains defined in [Route] attributes
          swagger.OperationFilter<IdRouteConstraintFilter>();

          // Allow file upload / download endpoints
          swagger.OperationFilter<FileUploadDownloadFilter>();

          // Fix invalid IDs in $ref values like "Users(email)basic" that violates RFC 3986
          swagger.OperationFilter<RfcCompliantRefValuesFilter>();

          ApplyCustomSchemaForType(swagger);

          swagger.OperationFilter<AttachRouteNameFilter>();

          // Add required properties
          swagger.SchemaFilter<AddSwaggerRequiredSchemaFilter>();

          // Exclude enum with EnumValueAttribute from Swagger
          swagger.SchemaFilter<SwaggerExcludeEnumValueSchemaFilter>();

          // Include enum with EnumValueAttribute in Swagger
          swagger.SchemaFilter<SwaggerIncludeEnumValueSchemaFilter>();

          // Actions marked [Obsolete] are left out of every document.
          swagger.IgnoreObsoleteActions();

        }).EnableSwaggerUi(uiConfig =>
        {
          // Lets the UI switch between the per-version documents.
          uiConfig.EnableDiscoveryUrlSelector();
          uiConfig.DocExpansion(DocExpansion.List);
        });
    }

    /// <summary>
    /// Configures API key security to pass ValvoVex.DMZ.WebApi access token in every request
    /// </summary>
    /// <param name="swagger"></param>
    private static void ConfigureTokenAuthentication(SwaggerDocsConfig swagger)
    {
      // api key approach with header
      swagger.ApiKey(
        "Authorization",
        "header",
        "Transfer API token. Put token value obtained using following format: \"Bearer {token}\"",
        null);
    }

    /// <summary>
    /// Can help with "Invalid schema ID. RFC 3986" test failures
    /// </summary>
    /// <param name="swagger"></param>
    private static void ApplyCustomSchemaForType(SwaggerDocsConfig swagger)
    {
        // DateTime and DateTime? are both documented as plain strings.
        swagger.MapType<DateTime>(() =>
        {
          var schema = new global::Swagger.Net.Schema();
          schema.type = "string";
          return schema;
        });

        swagger.MapType<DateTime?>(() =>
        {
            var schema = new global::Swagger.Net.Schema();
            schema.type = "string";
            return schema;
        });
    }

    /// <summary>
    /// Tell Swagger to use the corresponding xml comments file saved by CI machine in bin folder
    /// </summary>
    /// <param name="swagger"></param>
    private static void RegisterXmlDocFiles(SwaggerDocsConfig swagger)
    {
      // Each path has the form <base>\bin\ValvoVex.DMZ.WebApi.xml. nameof yields only the last
      // segment, so nameof(ValvoVex.DMZ) gives "DMZ".
      string appBasePath = AppDomain.CurrentDomain.BaseDirectory;
      var xmlDocFiles = new[] { "WebApi", "Application.Contracts" };

      foreach (var fileName in xmlDocFiles)
      {
        var xmlCommentsFilePath = $"{appBasePath}\\bin\\{nameof(ValvoVex)}.{nameof(ValvoVex.DMZ)}.{fileName}.xml";

        swagger.IncludeXmlComments(xmlCommentsFilePath);
      }
    }

    /// <summary>
    /// Defines is request is for Swagger, so we do not break any app functionality by injecting middleware
    /// </summary>
    /// <param name="context">Current owin context</param>
    /// <returns></returns>
    public static bool IsSwaggerRequest(IOwinContext context)
    {
      // The match is case-sensitive on the path ending. "/api/v1/swagger" matches, but
      // "/api/v1/swagger/ui/index" does not.
      return context.Request.Path.ToString().EndsWith("/swagger");
    }
  }
}
