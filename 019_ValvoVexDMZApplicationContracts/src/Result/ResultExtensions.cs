/*
 * Helpers that set errors on results and read or copy paging and sorting metadata. Each SetError
 * overload replaces Error with a new Error; one maps a numeric code to an ErrorType through a
 * caller-supplied dictionary. The paging readers derive page counts and record ranges from
 * TotalItems, ActualPageNumber and CalculatedPageSize, treating zero items as a special case.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using Error = ValvoVex.DMZ.Application.Contracts.Result.Errors.Error;
using ValvoVex.DMZ.Application.Contracts.Sorting;

namespace ValvoVex.DMZ.Application.Contracts.Result
{
    public static class ResultExtensions
    {
        public static void SetError(this IHasErrorResult result, ErrorType error, string description)
        {
            result.Error = new Error
            {
                ErrorType = error,
                Description = description
            };
        }

        /// <summary>
        /// The code is kept as ErrorCode even when the map has no entry for it.
        /// </summary>
        public static void SetError(this IHasErrorResult result, int silCode, string description,
            Dictionary<int, ErrorType> errorMap)
        {
            result.Error = new Error { ErrorType = GetErrorType(silCode, errorMap), Description = description, ErrorCode = silCode };
        }

        public static void SetError(this IHasErrorResult result, ErrorType error, string description, int errorCode)
        {
            result.Error = new Error
            {
                ErrorType = error,
                Description = description,
                ErrorCode = errorCode
            };
        }

        /// <summary>
        /// Unmapped codes fall back to InternalError instead of throwing.
        /// </summary>
        private static ErrorType GetErrorType(int errorCode, Dictionary<int, ErrorType> errorMap)
        {
            var result = ErrorType.InternalError;
            if (errorMap.ContainsKey(errorCode))
            {
                result = errorMap[errorCode];
            }

            return result;
        }

        /// <summary>
        /// Copies page number, size and total, but leaves SortedFields untouched.
        /// </summary>
        public static void SetActualPaging(this IPagedResult result, IPagedResult actualPaging)
        {
            result.ActualPageNumber = actualPaging.ActualPageNumber;
            result.CalculatedPageSize = actualPaging.CalculatedPageSize;
            result.TotalItems = actualPaging.TotalItems;
        }

        /// <summary>
        /// Zero items still count as one page; otherwise the count rounds up, so 60 items at 25 per
        /// page gives ceil(2.4) = 3.
        /// </summary>
        public static int GetTotalPages(this IPagedResult result)
        {
            return result.TotalItems == 0
                ? 1
                : ((int)System.Math.Ceiling((double)result.TotalItems / result.CalculatedPageSize));
        }

        /// <summary>
        /// First record number, 1-based: page 2 at 25 per page starts at 26, and zero items gives
        /// 0.
        /// </summary>
        public static long GetStartRecord(this IPagedResult result)
        {
            return result.TotalItems == 0
                ? 0
                : ((result.ActualPageNumber - 1) * result.CalculatedPageSize) + 1;
        }

        /// <summary>
        /// Computed as page times size, so page 2 at 25 per page gives 50; zero items gives 0.
        /// </summary>
        public static long GetEndRecord(this IPagedResult result)
        {
            return result.TotalItems == 0
                ? 0
                : result.ActualPageNumber * result.CalculatedPageSize;
        }

        /// <summary>
        /// Assigns the list reference, so both results then share one list and later additions show
        /// in both.
        /// </summary>
        public static void SetActualSortedFields(this ISortedResult result, ISortedResult actualSorting)
        {
            result.SortedFields = actualSorting.SortedFields;
        }

        /// <summary>
        /// Creates the list on first use, since list results start with SortedFields null.
        /// </summary>
        public static void AddSortingField(this ISortedResult result, string sortField, bool isAscending)
        {
            if (result.SortedFields == null)
            {
                result.SortedFields = new List<SortFieldDto>();
            }

            result.SortedFields.Add(new SortFieldDto
            {
                SortField = sortField,
                SortDirection = isAscending ? SortDirectionEnum.asc : SortDirectionEnum.desc
            });
        }
    }
}
