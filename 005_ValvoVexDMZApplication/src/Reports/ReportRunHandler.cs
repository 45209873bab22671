/*
 * Runs a report and returns one page of its rows for users with at least Auditor permission. The
 * flow mirrors the report list handler. It checks permission, clamps the page size, validates
 * paging and calls the engine with an OutCollectionInfo. It then checks the page size and copies
 * the actual paging and sort state. Unlike the list handler, it passes the sort field to the
 * engine without an allowed-field check.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Reports;
using ValvoVex.DMZ.Application.Contracts.Request;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Reports
{
    public class ReportRunHandler : IRequestHandler<ReportRunRequest, ReportRunResult>
    {
        private readonly IReportEngine _reportEngine;
        private readonly IGlobalEngine _globalEngine;
        private readonly IHandlerAccessChecker _handlerAccessChecker;
        /// <summary>
        /// Same code-to-type table as the download handler, used when the engine returns null.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorMap = new Dictionary<int, ErrorType> { { 2020, ErrorType.WrongUser }, { 2850, ErrorType.Missing }, { 3986, ErrorType.Invalid }, { 4411, ErrorType.SubjectToSecurity } };

        public ReportRunHandler(IReportEngine reportEngine, IGlobalEngine globalEngine, IHandlerAccessChecker handlerAccessChecker)
        {
            _reportEngine = reportEngine;
            _globalEngine = globalEngine;
            _handlerAccessChecker = handlerAccessChecker;
        }

        public ReportRunResult Handle(ReportRunRequest request)
        {
            var result = new ReportRunResult();
            if (!_handlerAccessChecker.CheckUserHasMinPermission(result, UserPermissionType.Auditor))
            {
                return result;
            }

            request.ClampPageSize();

            if (!request.IsPagingValid(result))
            {
                return result;
            }

            var wasOut = new OutCollectionInfo();
            var reportRunResult = _reportEngine.ReportRun(request.Id, wasOut, request.Page, request.PerPage, request.SortField, request.IsSortAscending());
            // A null return is the only failure signal; an empty but non-null run result counts as
            // success.
            if (reportRunResult == null)
            {
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorMap);
                return result;
            }

            // Rows are stored before the page-size check, so a result that fails that check still
            // carries them.
            result.ReportsRunResults = reportRunResult;

            if (!request.IsPageSizeValid(wasOut, result))
            {
                return result;
            }

            result.SetActualPaging(wasOut);
            result.SetActualSortedFields(wasOut);


            return result;
        }
    }
}
