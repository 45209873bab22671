/*
 * Extension helpers that fill in and validate paging and sorting requests. The setters write raw
 * values with no checks. The Is...Valid methods then test those values; on failure they write an
 * InvalidParametersError with one ErrorItem into the supplied result and return false.
 * IsPageSizeValid also needs the result's page counts, so it can only run once those are filled
 * in.
 */
using System.Collections.Generic;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;

namespace ValvoVex.DMZ.Application.Contracts.Request
{
    public static class RequestExtensions
    {
        private const string SORT_DESCENDING = "desc";

        public static void SetPaging(this IPagingRequest paging, int page = 1, int perPage = 25)
        {
            paging.Page = page;
            paging.PerPage = perPage;
        }

        /// <summary>
        /// Caps PerPage at 200 without raising low values: 500 becomes 200, while 0 or negatives
        /// are left for IsPagingValid to reject.
        /// </summary>
        public static void ClampPageSize(this IPagingRequest paging)
        {
            if (paging.PerPage > 200)
            {
                paging.PerPage = 200;
            }
        }

        /// <summary>
        /// Matches SortField against the allowed names ignoring case, so "Title" passes for
        /// "title"; on failure it overwrites any existing Error.
        /// </summary>
        public static bool IsSortFieldValid(
            this ISortingRequest sortingRequest, IHasErrorResult errorResult, IList<string> validSortFields)
        {
            var result = validSortFields.Any(
                field => string.Equals(field, sortingRequest.SortField, System.StringComparison.OrdinalIgnoreCase));

            if (!result)
            {
                errorResult.Error = CreateInvalidParametersError(
                     "Sorting parameters are invalid",
                     "SortField parameter is not supported",
                     "sortField",
                     sortingRequest.SortField);
            }

            return result;
        }

        public static bool IsPagingValid(this IPagingRequest paging, IHasErrorResult errorResult)
        {
            var result = true;

            if (paging.Page < 1)
            {
                result = false;
                errorResult.Error = CreateInvalidParametersError(
                    "Page parameters are invalid",
                    "Page parameter should be positive integer",
                    "page",
                    paging.Page);
            }

            // Checked only when Page passed, so at most one error is reported and a page error is
            // never replaced.
            if (result && paging.PerPage < 1)
            {
                result = false;
                errorResult.Error = CreateInvalidParametersError(
                    "Page parameters are invalid",
                    "Per Page parameter should be positive integer",
                    "perPage",
                    paging.PerPage);
            }

            return result;
        }

        public static bool IsPageSizeValid(
            this IPagingRequest paging, IPagedResult pagedResult, IHasErrorResult errorResult)
        {
            var result = true;

            // Fails if the page is past either the page the result actually served or the computed
            // page count; page 4 with 60 items at 25 per page exceeds 3 pages.
            if (paging.Page > pagedResult.ActualPageNumber || paging.Page > pagedResult.GetTotalPages())
            {
                result = false;
                errorResult.Error = paging.CreatePageTooBigError();
            }

            return result;
        }

        public static InvalidParametersError CreatePageTooBigError(this IPagingRequest paging)
        {
            var error = CreateInvalidParametersError(
                "Page parameters are invalid",
                "Page does not exist",
                "page",
                paging.Page);
            // Overrides the InvalidParameters type set by the constructor, so this case reports as
            // not found.
            error.ErrorType = ErrorType.ResourceNotFound;

            return error;
        }

        private static InvalidParametersError CreateInvalidParametersError(string description, string message, string fieldName, object fieldValue)
        {
            return new InvalidParametersError
            {
                Description = description,
                Errors = new List<ErrorItem>
                {
                    new ErrorItem { Message = message, FieldName = fieldName, FieldValue = fieldValue }
                }
            };
        }

        public static void SetSorting(this ISortingRequest sortingRequest, string sortField, string sortDirection)
        {
            sortingRequest.SortField = sortField;
            sortingRequest.SortDirection = sortDirection;
        }

        /// <summary>
        /// A null or empty direction counts as ascending. Otherwise the trimmed, lower-cased value
        /// is descending only if it starts with "desc": " DESC " and "descending" give false, and
        /// any other text gives true.
        /// </summary>
        public static bool IsSortAscending(this ISortingRequest sortingRequest)
        {
            return (string.IsNullOrEmpty(sortingRequest.SortDirection) ? string.Empty : sortingRequest.SortDirection.Trim().ToLower()).StartsWith(
                SORT_DESCENDING) ==
                false;
        }
    }
}
