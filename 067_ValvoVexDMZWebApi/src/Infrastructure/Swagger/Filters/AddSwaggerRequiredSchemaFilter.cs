/*
 * Swagger schema filter that reflects over a type's public properties. For each property marked
 * with SwaggerRequiredAttribute, it adds the camel-cased name to the schema's required list.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using ValvoVex.DMZ.WebApi.Infrastructure.Attributes;
using Swagger.Net;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Swagger.Filters
{
  public class AddSwaggerRequiredSchemaFilter : ISchemaFilter
  {
    public void Apply(Schema schema, SchemaRegistry schemaRegistry, Type type)
    {
      var properties = type.GetProperties();

      foreach (var prop in properties)
      {
        var swaggerRequiredAttribute =
          prop.GetCustomAttribute(typeof(SwaggerRequiredAttribute));

        if (swaggerRequiredAttribute != null)
        {
          // Only the first character is lowercased, invariantly, so "SortOrder" becomes
          // "sortOrder".
          var swaggerRequiredPropertyName = $"{char.ToLowerInvariant(prop.Name[0])}{prop.Name.Substring(1)}";

          // The list is created on the first required property and appended to after that.
          if (schema.required == null)
          {
            schema.required = new List<string>() { swaggerRequiredPropertyName };
          }
          else
          {
            schema.required.Add(swaggerRequiredPropertyName);
          }
        }
      }
    }
  }
}
