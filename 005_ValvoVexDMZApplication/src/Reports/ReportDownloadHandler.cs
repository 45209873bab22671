/*
 * Runs a report for users with at least Auditor permission and returns its output as a
 * downloadable file. The report engine's ReportRun fills many ref outputs, and the handler uses
 * the returned content string plus the file name and content type. The content is encoded as UTF-8
 * and served from a memory stream along with its byte size and SHA-1 hash string. LogResult logs
 * an exception's message and hands it back.
 */
using System.Collections.Generic;
using System.IO;
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Reports;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.Cryptography;
using System;

namespace ValvoVex.DMZ.Application.Reports
{
    public class ReportDownloadHandler : IFileDownloadRequestHandler<ReportDownloadRequest, DownloadFileResult>
    {
        private readonly IReportEngine _reportEngine;
        private readonly IGlobalEngine _globalEngine;
        private readonly IHandlerAccessChecker _handlerAccessChecker;
        private readonly ILogger _logger;

        /// <summary>
        /// Maps engine error codes to result error types when ReportRun fails; the run handler uses
        /// the same table.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorMap = new Dictionary<int, ErrorType> { { 2020, ErrorType.WrongUser }, { 2850, ErrorType.Missing },
            { 3986, ErrorType.Invalid }, { 4411, ErrorType.SubjectToSecurity } };
        public ReportDownloadHandler(IReportEngine reportEngine, IGlobalEngine globalEngine, IHandlerAccessChecker handlerAccessChecker, ILogger logger)
        {
            _reportEngine = reportEngine;
            _globalEngine = globalEngine;
            _handlerAccessChecker = handlerAccessChecker;
            _logger = logger;
        }

        public DownloadFileResult Handle(ReportDownloadRequest request)
        {
            var result = new DownloadFileResult();
            if (!_handlerAccessChecker.CheckUserHasMinPermission(result, UserPermissionType.Auditor))
            {
                return result;
            }
            var outFormat = request.Format;
            IEnumerable<IEnumerable<ReportRunColumnResultDto>> runResults = null;
            string reportName = null;
            string fileName = null;
            int recordCount = 0;
            string contentType = null;
            bool hasMoreRecords = false;
            string reportQuery = null;
            // outFormat starts as the requested format and is passed by ref, so the engine may
            // change it; the other ref locals start empty and act as outputs. The remaining
            // literal arguments are fixed values.
            var reportContent = _reportEngine.ReportRun(request.Id, ref outFormat, ref reportName, ref fileName, ref recordCount, ref contentType, true, ref hasMoreRecords, ref reportQuery, null, -1, -1, string.Empty, false, ref runResults);
            // Null and empty content both count as failure, so a report that renders to an empty
            // string comes back as an error, not as an empty file.
            if (string.IsNullOrEmpty(reportContent))
            {
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorMap);
                return result;
            }
            // FileSize is the UTF-8 byte count, not the character count: content holding one
            // letter such as é counts it as two bytes.
            byte[] contentBytes = Core.Constants.Utf8Encoding.GetBytes(reportContent);

            result.Filename = fileName;
            result.OriginalFilename = fileName;
            result.FileSize = contentBytes.Length;
            result.FileStream = new MemoryStream(contentBytes);
            result.ContentType = contentType;
            result.Hash = Hashing.ComputeSha1HashString(contentBytes);

            return result;
        }

        /// <summary>
        /// Returns an empty string for a null exception without logging; otherwise it logs the
        /// message at Normal level and returns it.
        /// </summary>
        public string LogResult(Exception ex)
        {
            if (ex == null)
            {
                return string.Empty;
            }

            _logger.LogMessage(LogLev.Normal, ex.Message);
            return ex.Message;
        }
    }
}
