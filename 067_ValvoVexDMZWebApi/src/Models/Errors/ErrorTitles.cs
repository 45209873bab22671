/*
 * Maps HTTP status codes to fixed error titles for error bodies; any code not in the table falls
 * back to the enum's name.
 */
using System.Collections.Generic;
using System.Net;

namespace ValvoVex.DMZ.WebApi.Models.Errors
{
    public static class ErrorTitles
    {
        /// <summary>
        /// 422 is cast from its number so it can be used as a key alongside the named codes.
        /// </summary>
        public const HttpStatusCode HttpStatusCode_UnprocessableEntity = (HttpStatusCode) 422;

        private static readonly Dictionary<HttpStatusCode, string> _errorTypeData =
            new Dictionary<HttpStatusCode, string>
            {
                [HttpStatusCode.InternalServerError] = "Server Error",
                [HttpStatusCode_UnprocessableEntity] = "Invalid Request Parameters",
                [HttpStatusCode.BadRequest] = "Request Cannot Be Parsed",
                [HttpStatusCode.NotFound] = "Resource Not Found",
                [HttpStatusCode.Forbidden] = "Forbidden",
                [HttpStatusCode.Conflict] = "Operation Conflicted"
            };

        public static string GetTitle(HttpStatusCode code)
        {
            // For example, 401 is not in the table and yields "Unauthorized", while an undefined
            // code such as 499 yields "499".
            return _errorTypeData.TryGetValue(code, out var title) ? title : code.ToString();
        }
    }
}
