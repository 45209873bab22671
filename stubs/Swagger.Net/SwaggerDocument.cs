// Stand-in for the Swagger.Net NuGet package, which no registry here serves. Only the members this
// project calls, written from those callers (067 SwaggerConfiguration, its schema/operation/document
// filters, and the [SwaggerResponse]/[SwaggerResponseRemoveDefaults] attributes on controllers):
// a Swagger 2.0 document per API version built from Web API's API explorer.

using System;
using System.Collections.Generic;
using System.Web.Http.Description;
using Newtonsoft.Json;

namespace Swagger.Net
{
    public class SwaggerDocument
    {
        public readonly string swagger = "2.0";
        public Info info;
        public string host;
        public string basePath;
        public IList<string> schemes;
        public IList<string> consumes;
        public IList<string> produces;
        public IDictionary<string, PathItem> paths;
        public IDictionary<string, Schema> definitions;
        public IDictionary<string, SecurityScheme> securityDefinitions;
        public IList<IDictionary<string, IEnumerable<string>>> security;
        public IList<Tag> tags;
    }

    public class Info
    {
        public string version;
        public string title;
        public string description;
    }

    public class Tag
    {
        public string name;
        public string description;
    }

    public class SecurityScheme
    {
        public string type;
        public string description;
        public string name;
        [JsonProperty("in")]
        public string @in;
    }

    public class PathItem
    {
        [JsonProperty("$ref")]
        public string @ref;
        public Operation get;
        public Operation put;
        public Operation post;
        public Operation delete;
        public Operation options;
        public Operation head;
        public Operation patch;
        public IList<Parameter> parameters;
    }

    public class Operation
    {
        public IList<string> tags;
        public string summary;
        public string description;
        public string operationId;
        public IList<string> consumes;
        public IList<string> produces;
        public IList<Parameter> parameters;
        public IDictionary<string, Response> responses;
        public IList<string> schemes;
        public bool? deprecated;
        public IList<IDictionary<string, IEnumerable<string>>> security;
    }

    public class Parameter
    {
        [JsonProperty("$ref")]
        public string @ref;
        public string name;
        [JsonProperty("in")]
        public string @in;
        public string description;
        public bool? required;
        public Schema schema;
        public string type;
        public string format;
        public Schema items;
        [JsonProperty("default")]
        public object @default;
        [JsonProperty("enum")]
        public IList<object> @enum;
    }

    public class Response
    {
        public string description;
        public Schema schema;
    }

    public class Schema
    {
        [JsonProperty("$ref")]
        public string @ref;
        public string title;
        public string description;
        public string type;
        public string format;
        [JsonProperty("default")]
        public object @default;
        public IList<string> required;
        public Schema items;
        public IDictionary<string, Schema> properties;
        public Schema additionalProperties;
        [JsonProperty("enum")]
        public IList<object> @enum;
        public bool? readOnly;
    }

    public interface ISchemaFilter
    {
        void Apply(Schema schema, SchemaRegistry schemaRegistry, Type type);
    }

    public interface IOperationFilter
    {
        void Apply(Operation operation, SchemaRegistry schemaRegistry, ApiDescription apiDescription);
    }

    public interface IDocumentFilter
    {
        void Apply(SwaggerDocument swaggerDoc, SchemaRegistry schemaRegistry, IApiExplorer apiExplorer);
    }

    public static class ApiDescriptionExtensions
    {
        /// <summary>
        /// "Controller_Action", the operation id of an action.
        /// </summary>
        public static string GetUniqueID(this ApiDescription apiDescription)
        {
            return apiDescription.ActionDescriptor.ControllerDescriptor.ControllerName + "_" + apiDescription.ActionDescriptor.ActionName;
        }
    }
}

namespace Swagger.Net.Annotations
{
    using System.Net;

    /// <summary>
    /// Documents a response of an action: status code, description and body type.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Method, AllowMultiple = true)]
    public class SwaggerResponseAttribute : Attribute
    {
        public SwaggerResponseAttribute(HttpStatusCode statusCode, string description = null, Type type = null)
            : this((int)statusCode, description, type)
        {
        }

        public SwaggerResponseAttribute(int statusCode, string description = null, Type type = null)
        {
            StatusCode = statusCode;
            Description = description;
            Type = type;
        }

        public int StatusCode { get; }

        public string Description { get; set; }

        public Type Type { get; set; }
    }

    /// <summary>
    /// Leaves out the default 200/204 response, so only [SwaggerResponse] ones are documented.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Method)]
    public class SwaggerResponseRemoveDefaultsAttribute : Attribute
    {
    }
}
