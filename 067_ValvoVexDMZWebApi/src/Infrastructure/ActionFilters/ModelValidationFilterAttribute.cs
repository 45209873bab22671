using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.WebApi.Models.Errors;
using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Filters;
using System.Web.Http.ModelBinding;

namespace ValvoVex.DMZ.WebApi.Infrastructure.ActionFilters
{
    /// <summary>
    /// Attribute to add global model validations before executing the action method. It returns <see cref="HttpStatusCode.BadRequest"/>
    /// along with the errors if the model state is not valid.
    /// </summary>
    public class ModelValidationFilterAttribute : ActionFilterAttribute
    {
        private readonly ISILGetMsg _i18N;
        /// <summary>
        /// The converter is used only to build the parameter validation error model.
        /// </summary>
        private readonly RequestResultConverter converter = new RequestResultConverter();

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="i18N">The message lookup</param>
        public ModelValidationFilterAttribute(ISILGetMsg i18N)
        {
            _i18N = i18N;
        }

        /// <summary>
        /// Overrides the OnActionExecuting method to reject the request if parameters are not bound or the model state is not valid.
        /// </summary>
        /// <param name="actionContext"></param>
        public override void OnActionExecuting(HttpActionContext actionContext)
        {
            var modelState = actionContext.ModelState;
            // These checks run in order. If both fail, the validation response below replaces the
            // "invalid data" response set here.
            if (NotBoundParametersExist(actionContext))
            {
                actionContext.Response = actionContext.Request.CreateErrorResponse(HttpStatusCode.BadRequest, new HttpError { { "detail", "Request contains invalid data" } });
            }

            if (!modelState.IsValid)
            {
                var resultCode = HttpStatusCode.BadRequest;

                // Each error under a key produces one item, but BuildError reads only the first
                // error for that key. A key with three errors therefore gives three identical
                // items.
                var errors = modelState.Keys.SelectMany(key =>
                {
                    if (modelState[key] != null && modelState[key].Errors != null)
                    {
                        return modelState[key].Errors.Select(e => BuildError(key, modelState[key]));
                    }
                    return Enumerable.Empty<ErrorItem>();

                }).ToList();

                // The message receives the number of distinct failing fields, so duplicate items
                // are not counted twice. For example, two errors on Email and one on Name give
                // "2".
                string parameters = _i18N.GetMsg(90005,
                    errors.GroupBy(e => e.FieldName)
                    .Count()
                    .ToString()
                );

                var errorModel = converter.CreateParameterValidationError(parameters, errors);
                actionContext.Response = actionContext.Request.CreateResponse(resultCode, errorModel);
            }
        }

        private ErrorItem BuildError(string key, ModelState modelState)
        {
            var err = new ErrorItem()
            {
                FieldName = ParsePropertyNameFromKey(key)
            };
            err.FieldValue = modelState.Value?.AttemptedValue;
            var modelError = modelState.Errors?[0]; // Only one per property - it overwrites. We sort them by importance server side.
            // Binding and conversion failures often leave ErrorMessage empty and carry an
            // Exception instead, so its message is used as the fallback.
            err.Message = string.IsNullOrEmpty(modelError?.ErrorMessage) ? modelError?.Exception?.Message : modelError.ErrorMessage;
            return err;
        }

        private string ParsePropertyNameFromKey(string key)
        {
            // "body.Address.Email" becomes "Email". A key with no dot is returned whole, because
            // -1 + 1 is 0.
            return key.Substring(key.LastIndexOf(".") + 1);
        }

        private bool NotBoundParametersExist(HttpActionContext actionContext)
        {
            // Any null argument counts as unbound, including an optional one or an absent body.
            return actionContext.ActionArguments.Values.Any(v => v == null);
        }
    }
}
