/*
 * Swagger response annotation for error statuses. The description is the ErrorTitles title for the
 * status. The body type is UnprocessableEntityErrorModel for 422 and ErrorModel otherwise,
 * matching the model RequestResultConverter builds for invalid-parameter errors.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Net;
using ValvoVex.DMZ.WebApi.Models.Errors;
using Swagger.Net.Annotations;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Swagger
{
  [ExcludeFromCodeCoverage]
  public class TransferErrorResponseAttribute : SwaggerResponseAttribute
  {
    public TransferErrorResponseAttribute(HttpStatusCode statusCode)
      : base(statusCode, ErrorTitles.GetTitle(statusCode), GetErrorModelType(statusCode))
    {
    }

    private static Type GetErrorModelType(HttpStatusCode statusCode)
    {
      return statusCode == (HttpStatusCode)422
        ? typeof(UnprocessableEntityErrorModel)
        : typeof(ErrorModel);
    }
  }
}
