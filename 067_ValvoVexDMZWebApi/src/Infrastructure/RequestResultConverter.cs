/*
 * Turns handler results into Web API responses. Convert checks whether a result implements
 * IHasErrorResult. A plain or successful result goes through the caller's mapper and then either a
 * custom response function or a 200 negotiated body. A failed result becomes an ErrorModel whose
 * status comes from the ErrorType table. ConvertPaged builds a PagedModel, with sort field names
 * lowercased at the first letter when the result is sorted, and then hands it to Convert.
 * CreateParameterValidationError builds the same field-error body outside the handler path.
 */
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using System.Web;
using System.Web.Http;
using System.Web.Http.Results;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Sorting;
using ValvoVex.DMZ.WebApi.Models.Collection;
using ValvoVex.DMZ.WebApi.Models.Errors;

namespace ValvoVex.DMZ.WebApi.Infrastructure
{
    public class RequestResultConverter : IRequestResultConverter
    {
        /// <summary>
        /// Maps each ErrorType to its HTTP status, with InvalidParameters written as a cast 422.
        /// GetErrorResult answers 500 for any type missing here, and CreateParameterValidationError
        /// keeps its literal title in that case.
        /// </summary>
        private static readonly Dictionary<ErrorType, HttpStatusCode> _errorTypeData = new Dictionary<ErrorType, HttpStatusCode>
        {
            [ErrorType.Unknown]           = HttpStatusCode.InternalServerError,
            [ErrorType.InvalidParameters] = (HttpStatusCode)422,
            [ErrorType.AlreadyExists]     = HttpStatusCode.BadRequest,
            [ErrorType.NotFound]          = HttpStatusCode.NotFound,
            [ErrorType.NotAllowed]        = HttpStatusCode.Forbidden,
            [ErrorType.AlreadyProcessed]  = HttpStatusCode.Conflict
        };

        public IHttpActionResult Convert<THandlerResult, TApiResult>(
            ApiController controller,
            THandlerResult result,
            System.Func<THandlerResult, TApiResult> resultMapper,
            System.Func<TApiResult, IHttpActionResult> successResponseFunc = null)
        {
            // Results that carry no error information count as successes. The mapper runs only on
            // success paths, so it never sees a failed result.
            if (!(result is IHasErrorResult errorResult))
            {
                return GetSuccessResult(controller, resultMapper(result), successResponseFunc);
            }

            return errorResult.IsSuccessful
                ? GetSuccessResult(controller, resultMapper(result), successResponseFunc)
                : GetErrorResult(controller, errorResult);
        }

        public IHttpActionResult Convert<THandlerResult>(
            ApiController controller,
            THandlerResult result,
            System.Func<IHttpActionResult> successResponseFunc = null)
        {
            // This overload ignores the result's value. By default it answers with an empty 200
            // OkResult, and if the caller gives a parameterless function it uses that instead.
            System.Func<THandlerResult, IHttpActionResult> successFunc = r => GetSuccessResult(controller);

            if (successResponseFunc != null)
            {
                successFunc = r => successResponseFunc();
            }

            // The identity mapper only satisfies the generic overload's signature, since neither
            // success function reads the result.
            return Convert(controller, result, r => r, successFunc);
        }

        public IHttpActionResult ConvertPaged<THandlerResult, TItem, TApiResult>(
            ApiController controller,
            THandlerResult result,
            System.Func<THandlerResult, IEnumerable<TItem>> itemsSelector,
            System.Func<TItem, TApiResult> itemMapper,
            System.Func<PagedModel<TApiResult>, IHttpActionResult> successResponseFunc = null)
            where THandlerResult : IPagedResult
        {
            // The paged model is built before Convert checks for an error, so itemsSelector is
            // called on failed results too. Convert then discards pagedResult when the result
            // failed. Select is deferred, so when itemMapper runs depends on how the sequence is
            // later enumerated.
            var items = itemsSelector(result).Select(itemMapper);

            var pagedResult = PagedModel.Build(result, items);

            if (result is ISortedResult sortedResult)
            {
                BuildSorting(sortedResult, pagedResult);
            }

            return Convert(controller, result, r => pagedResult, successResponseFunc);
        }

        public ErrorModel CreateParameterValidationError(
            string errorDescription,
            IEnumerable<ErrorItem> validationErrors)
        {
            var error = new InvalidParametersError
            {
                Description = errorDescription,
                Errors = validationErrors.ToList()
            };

            var errorModel = CreateErrorModel(error);

            var title = "Invalid parameters";
            // The title comes from the status mapped for the error's type, and the literal above
            // stays only if that type is absent from the table.
            if (_errorTypeData.TryGetValue(error.ErrorType, out var status))
            {
                title = ErrorTitles.GetTitle(status);
            }

            errorModel.Title = title;

            // Unlike GetErrorResult, no ErrorCode is set on this model.
            CheckInvalidParamsError(error, errorModel);

            return errorModel;
        }

        private static void BuildSorting<TApiResult>(ISortedResult sortedResult, PagedModel<TApiResult> pagedModel)
        {
            // This changes the SortedFields items in place, so the handler's result object also
            // ends up holding the lowercased names. A null SortedFields leaves Sorting null.
            pagedModel.Sorting = sortedResult.SortedFields?
              .Select(
                    sortedField =>
                    {
                        sortedField.SortField = DecapitalizeFirstLetter(sortedField.SortField);
                        return sortedField;
                    })
              .ToList();
        }

        private static string DecapitalizeFirstLetter(string str)
        {
            // Null, whitespace-only and one-character strings come back unchanged, so "A" stays
            // "A" while "Name" becomes "name".
            if (string.IsNullOrWhiteSpace(str) || str.Length <= 1)
            {
                return str;
            }

            var sb = new StringBuilder(str);
            sb[0] = char.ToLower(sb[0]);
            return sb.ToString();
        }

        private static IHttpActionResult GetSuccessResult<TResult>(
            ApiController controller,
            TResult model,
            System.Func<TResult, IHttpActionResult> successResponseFunc = null)
        {
            if (successResponseFunc == null)
            {
                return new OkNegotiatedContentResult<TResult>(model, controller);
            }

            return successResponseFunc(model);
        }

        private static IHttpActionResult GetSuccessResult(
            ApiController controller,
            System.Func<IHttpActionResult> successResponseFunc = null)
        {
            if (successResponseFunc == null)
            {
                return new OkResult(controller);
            }

            return successResponseFunc();
        }

        private static ErrorModel CreateErrorModel(Error error)
        {
            // An InvalidParametersError gets the UnprocessableEntityErrorModel subtype, which
            // CheckInvalidParamsError relies on when it casts. The two checks must stay in step,
            // or the cast throws.
            var errorModel = error is InvalidParametersError
              ? (ErrorModel)new UnprocessableEntityErrorModel()
              : new ErrorModel();

            // The description is HTML-decoded, so "&amp;" reaches the client as "&".
            errorModel.Detail = HttpUtility.HtmlDecode(error.Description);

            return errorModel;
        }

        private static IHttpActionResult GetErrorResult(ApiController controller, IHasErrorResult result)
        {
            var error = result.Error;

            var errorModel = CreateErrorModel(error);

            // Any error type not in the table becomes 500 Internal Server Error.
            if (!_errorTypeData.TryGetValue(error.ErrorType, out var statusCode))
            {
                statusCode = HttpStatusCode.InternalServerError;
            }

            errorModel.Title = ErrorTitles.GetTitle(statusCode);

            errorModel.ErrorCode = error.ErrorCode;

            CheckInvalidParamsError(error, errorModel);

            return new NegotiatedContentResult<ErrorModel>(statusCode, errorModel, controller);
        }

        private static void CheckInvalidParamsError(Error error, ErrorModel errorModel)
        {
            // Only the first error reported for each FieldName is kept. For example, two errors on
            // "Email" yield one entry with field "email". A null FieldValue is sent as an empty
            // string.
            if (error is InvalidParametersError invalidParamsError)
            {
                ((UnprocessableEntityErrorModel)errorModel).Errors.AddRange(
                  invalidParamsError.Errors.GroupBy(e => e.FieldName)
                    .Select(g => g.First())
                    .Select(
                    e => new FieldErrorModel
                    {
                        Field = DecapitalizeFirstLetter(e.FieldName),
                        Rejected = e.FieldValue?.ToString() ?? "",
                        Message = e.Message
                    }));
            }
        }
    }
}
