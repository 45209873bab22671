/*
 * Creates a report for users with at least Auditor permission and returns it as a ReportDto. Every
 * request field is passed by position to the report engine's ReportAdd, with the optional start
 * and end dates turned into strings first. The engine returns the new report's id, or -1 on
 * failure. On success the report is read back by that id and mapped from ReportBase; on failure
 * the global engine's error is mapped, with 2850 the only code given a type here.
 */
using System;
using System.Collections.Generic;
using AutoMapper;
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Reports;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Reports;

namespace ValvoVex.DMZ.Application.Reports
{
    internal class AddReportHandler : IRequestHandler<ReportAddRequest, ReportAddResult>
    {
        private readonly IGlobalEngine _globalEngine;
        private readonly IReportEngine _reportEngine;
        private readonly IHandlerAccessChecker _accessChecker;

        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType> { { 2850, ErrorType.Invalid } };

        public AddReportHandler(
            IGlobalEngine globalEngine,
            IReportEngine reportEngine,
            IHandlerAccessChecker accessChecker)
        {
            _globalEngine = globalEngine;
            _reportEngine = reportEngine;
            _accessChecker = accessChecker;
        }

        public ReportAddResult Handle(ReportAddRequest request)
        {
            var result = new ReportAddResult();

            // The access checker writes its own error into result when the user falls short, so
            // the result is returned as is.
            if (!_accessChecker.CheckUserHasMinPermission(result, UserPermissionType.Auditor))
            {
                return result;
            }

            // The argument order must match ReportAdd's parameter list exactly, because every
            // value is passed by position; the last two arguments are fixed literals.
            var newReportId = _reportEngine.ReportAdd(request.Category,
                request.Title,
                request.Type,
                request.OutputFormat,
                request.Schedule,
                request.SaveInFolder,
                request.SaveAsFile,
                request.OverwriteExistingFile,
                request.ShowQuery,
                request.CSVDelimiter,
                request.CSVQuoteMark,
                request.CSVEscapeFormulaPrefix,
                GetOptionDateString(request.OptionStartDate),
                GetOptionDateString(request.OptionEndDate),
                request.OptionSizeUnits,
                request.OptionAttemptThreshold,
                request.OptionIPThreshold,
                request.OptionUsernameThreshold,
                request.CustomFields,
                request.CustomTables,
                request.CustomCriteria,
                request.CustomGrouping,
                request.CustomOrder,
                request.CustomLimit,
                0,
                true);



            // Only -1 is treated as failure; any other id, including 0, is taken as a created
            // report and read back.
            if (newReportId != -1)
            {
                //get back newly added report
                var report = _reportEngine.ReportGetDetails(newReportId);
                result.Report = Mapper.Map<ReportBase, ReportDto>(report);
            }
            else
            {
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
            }

            return result;
        }

        /// <summary>
        /// Turns a missing date into an empty string and any other date into year-month-day with
        /// dashes and zero padding, so month 3 and day 5 become "03" and "05"; the time of day is
        /// dropped.
        /// </summary>
        private static string GetOptionDateString(DateTime? optionDate)
        {
            if (!optionDate.HasValue)
            {
                return string.Empty;
            }
            return optionDate.Value.ToString("yyyy-MM-dd");
        }
    }
}
