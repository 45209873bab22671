/*
 * Lists reports one page at a time for users with at least Auditor permission. The checks run in
 * order, and each failing one leaves its error in the result and returns early: permission, then
 * paging after the page size is clamped, then the sort field, which may only be "title". The
 * engine fills an OutCollectionInfo with the paging and sort state it actually applied. That state
 * is checked against the request and copied into the result.
 */
using System.Collections.Generic;
using AutoMapper;
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Reports;
using ValvoVex.DMZ.Application.Contracts.Request;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Reports;

namespace ValvoVex.DMZ.Application.Reports
{
    public class ReportListHandler : IRequestHandler<ReportListRequest, ReportListResult>
    {
        private readonly IReportEngine _reportEngine;
        private readonly IHandlerAccessChecker _handlerAccessChecker;

        public ReportListHandler(IReportEngine reportEngine, IHandlerAccessChecker handlerAccessChecker)
        {
            _reportEngine = reportEngine;
            _handlerAccessChecker = handlerAccessChecker;
        }

        public ReportListResult Handle(ReportListRequest request)
        {
            var result = new ReportListResult();

            if (!_handlerAccessChecker.CheckUserHasMinPermission(result, UserPermissionType.Auditor))
            {
                return result;
            }

            request.ClampPageSize();

            if (!request.IsPagingValid(result))
            {
                return result;
            }

            if (!request.IsSortFieldValid(result, new List<string> { "title" }))
            {
                return result;
            }

            var wasOut = new OutCollectionInfo();
            var reports = _reportEngine.ReportList(wasOut, request.Page, request.PerPage, request.SortField, request.IsSortAscending());
            // The mapped list is stored before the page-size check, so a result that fails that
            // check still carries it.
            result.Reports = Mapper.Map<List<ReportBase>, List<ReportDto>>(reports);

            if (!request.IsPageSizeValid(wasOut, result))
            {
                return result;
            }

            // Paging and sort fields are reported from what the engine actually applied, not from
            // the request.
            result.SetActualPaging(wasOut);
            result.SetActualSortedFields(wasOut);

            return result;
        }
    }
}
