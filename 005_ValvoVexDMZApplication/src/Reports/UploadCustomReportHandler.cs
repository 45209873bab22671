/*
 * Imports a custom report from an uploaded XML file in two steps. First the upload framework calls
 * GetUploadStream and writes the file into the memory stream it returns. GetResult then checks
 * Auditor permission and parses the buffered XML. The report engine turns it into a ReportBase,
 * which is mapped to a ReportAddRequest and handed to the injected add-report handler. The stream
 * field is the only state shared between the two calls.
 */
using System.Collections.Generic;
using System.IO;
using System.Xml;
using AutoMapper;
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Reports;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Reports;

namespace ValvoVex.DMZ.Application.Reports
{
    internal class UploadCustomReportHandler : IFileUploadRequestHandler<EmptyRequest, ReportAddResult>
    {
        private readonly IReportEngine _reportEngine;
        private readonly ISILGetMsg _i18N;
        private readonly IRequestHandler<ReportAddRequest, ReportAddResult> _addReportHandler;
        private readonly IHandlerAccessChecker _accessChecker;
        /// <summary>
        /// Null until GetUploadStream runs; each call replaces it, so only the last uploaded file
        /// is read in GetResult.
        /// </summary>
        private MemoryStream _fileUploadStream;

        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType> { { 3977, ErrorType.Invalid } };

        public UploadCustomReportHandler(IReportEngine reportEngine, IRequestHandler<ReportAddRequest, ReportAddResult> addReportHandler, ISILGetMsg i18N, IHandlerAccessChecker accessChecker)
        {
            _reportEngine = reportEngine;
            _addReportHandler = addReportHandler;
            _i18N = i18N;
            _accessChecker = accessChecker;
        }

        #region IFileUploadRequestHandler

        public Stream GetUploadStream(EmptyRequest request, string fieldName, string fileName)
        {
            _fileUploadStream = new MemoryStream();
            return _fileUploadStream;
        }

        public ReportAddResult GetResult()
        {
            var result = new ReportAddResult();

            // The file is already buffered by the time permission is checked, because the check
            // runs in GetResult.
            if (!_accessChecker.CheckUserHasMinPermission(result, UserPermissionType.Auditor))
            {
                return result;
            }

            if (_fileUploadStream != null)
            {
                var xDoc = Xml.GetSafeNonValidatingXmlDocument(_fileUploadStream); // prevent XXE 
                var reportAddRequest = Mapper.Map<ReportBase, ReportAddRequest>(_reportEngine.GetReportFromXmlDocument(xDoc));
                // The add handler's result replaces the local one, so any error it sets is what
                // the caller sees.
                result = _addReportHandler.Handle(reportAddRequest);
            }
            else
            {
                // Reached when GetResult runs without any upload; 3977 is the one entry in the
                // map.
                result.SetError(3977, _i18N.GetMsg(90009), _errorCodeMap);
            }

            return result;
        }

        #endregion
    }
}
