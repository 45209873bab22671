/*
 * Returns a filtered, sorted page of log entries from IOrgEngine. Handle validates paging, the
 * three filter enums and the date range. It then asks HistoryGetFilters to turn the request's
 * filters into a where clause, join and index list, which GetOrgLogs uses together with paging,
 * sorting and the suppress flags. The OutCollectionInfo filled by GetOrgLogs drives the page-size
 * check and the paging and sort fields echoed back. A null list reports the IGlobalEngine error,
 * with code 2020 classed as Fatal.
 */
namespace ValvoVex.DMZ.Application.Logs
{
    using System;
    using System.Collections.Generic;
    using global::ValvoVex.DMZ.Application.Contracts.Engine;
    using global::ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
    using global::ValvoVex.DMZ.Application.Contracts.Logs;
    using global::ValvoVex.DMZ.Application.Contracts.Logs.Enum;
    using global::ValvoVex.DMZ.Application.Contracts.Request;
    using global::ValvoVex.DMZ.Application.Contracts.Result;
    using global::ValvoVex.DMZ.ClassLib;
    using Errors = Contracts.Result.Errors;

    /// <summary>
    /// Provides the request handler for GetLogsListRequest.
    /// </summary>
    public class GetLogsListHandler : IRequestHandler<GetLogsListRequest, GetLogsListResult>
    {
        private readonly IGlobalEngine _globalEngine;
        private readonly IOrgEngine _orgEngine;
        private readonly ISILGetMsg _i18N;
        private readonly SILGlobals _siGlobs;

        private readonly Dictionary<int, Errors.ErrorType> _errorCodeMap = new()
        {
            { 2020, Errors.ErrorType.Fatal }
        };

        public GetLogsListHandler(IGlobalEngine globalEngine, IOrgEngine orgEngine, ISILGetMsg i18N, SILGlobals siGlobs)
        {
            _globalEngine = globalEngine;
            _orgEngine = orgEngine;
            _i18N = i18N;
            _siGlobs = siGlobs;
        }

        public GetLogsListResult Handle(GetLogsListRequest request)
        {
            var result = new GetLogsListResult();

            request.ClampPageSize();
            if (!request.IsPagingValid(result))
                return result;

            var output = new OutCollectionInfo();

            // An undefined value in any of the three enums produces no error. The result comes
            // back with no Logs, and its paging and sort fields are taken from an
            // OutCollectionInfo the engine never filled.
            if (!Enum.IsDefined(typeof(LogActionFilter), request.Action) ||
                !Enum.IsDefined(typeof(LogSuccessFailureFilter), request.SuccessFailure) ||
                !Enum.IsDefined(typeof(LogSizeComparisonFilter), request.SizeComparison))
            {
                result.SetActualPaging(output);
                result.SetActualSortedFields(output);
                return result;
            }

            // Missing bounds widen the range to a fixed earliest date and DateTime.MaxValue, so
            // omitting both matches every timestamp between them.
            var startDateTime = request.StartDateTime ?? new DateTime(1753, 1, 1);
            var endDateTime = request.EndDateTime ?? DateTime.MaxValue;
            // Only a start strictly later than the end is rejected, so equal bounds pass. This
            // error uses message 90518 and code 2850 rather than the engine's error state.
            if (startDateTime.CompareTo(endDateTime) > 0)
            {
                result.SetError(Errors.ErrorType.Validation, _i18N.GetMsg(90518), 2850);
                return result;
            }

            var historyFiltersDto = _orgEngine.HistoryGetFilters(startDateTime
                , endDateTime
                , request.Action
                , request.UserNameContains
                , request.UserId
                , ""
                , request.FileIdContains
                , request.FileNameContains
                , request.SizeComparison
                , request.Size
                , request.FolderId
                , request.FolderPathContains
                , request.IpContains
                , request.AgentBrandContains
                , request.SuccessFailure);

            // The request's sort field and direction come first, followed by a fixed "action" and
            // "ASC" pair, and the filter output is passed through unchanged.
            var data = _orgEngine.GetOrgLogs(
                ref output,
                request.Page,
                request.PerPage,
                request.SortField,
                request.SortDirection,
                "action",
                "ASC",
                request.SuppressSigns,
                request.SuppressEmailNotes,
                request.SuppressLogViews
                , historyFiltersDto.WhereClause
                , historyFiltersDto.WhereJoin
                , historyFiltersDto.ForceIndexList);
            if (data != null)
            {
                // The page-size check runs against the engine's output before Logs is assigned, so
                // a rejected request returns no entries.
                if (!request.IsPageSizeValid(output, result))
                    return result;

                result.Logs = data;

                result.SetActualPaging(output);
                result.SetActualSortedFields(output);
            }
            else
            {
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
            }

            return result;
        }
    }
}
