/*
 * Swagger annotation documenting a 204 No Content response that has no body type.
 */
using System.Diagnostics.CodeAnalysis;
using System.Net;
using Swagger.Net.Annotations;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Swagger
{
  [ExcludeFromCodeCoverage]
  public class SwaggerNoContentResponseAttribute : SwaggerResponseAttribute
  {
    public SwaggerNoContentResponseAttribute()
      : base(HttpStatusCode.NoContent, "No Content", typeof(void))
    {
    }
  }
}
