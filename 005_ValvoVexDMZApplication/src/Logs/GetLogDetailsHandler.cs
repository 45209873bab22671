/*
 * Fetches a single log entry by id through IOrgEngine. The id is converted to text and parsed as a
 * long. A value that fails to parse and a query that returns no row both give the same
 * ObjectNotFound error, with code 2020 and message 20085 from ISILGetMsg.
 */
namespace ValvoVex.DMZ.Application.Logs
{
    using System;
    using System.Globalization;
    using System.Linq;
    using global::ValvoVex.DMZ.Application.Contracts.Engine;
    using global::ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
    using global::ValvoVex.DMZ.Application.Contracts.Logs;
    using global::ValvoVex.DMZ.Application.Contracts.Result;
    using global::ValvoVex.DMZ.ClassLib;
    using Errors = global::ValvoVex.DMZ.Application.Contracts.Result.Errors;

    /// <summary>
    /// provides the request handler for LogRequest
    /// </summary>
    public class GetLogDetailsHandler : IRequestHandler<LogRequest, LogDetailsResult>
    {

        private readonly IOrgEngine _orgEngine;
        private readonly ISILGetMsg _msg;
        public GetLogDetailsHandler(IOrgEngine orgEngine, ISILGetMsg msg)
        {
            _orgEngine = orgEngine;
            _msg = msg;
        }

        public LogDetailsResult Handle(LogRequest request)
        {
            var result = new LogDetailsResult();

            // Parsing with NumberStyles.Integer and the invariant culture accepts only an optional
            // sign, digits and surrounding whitespace.
            if (!long.TryParse(Convert.ToString(request.Id, CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, out var logId))
            {
                result.SetError(Errors.ErrorType.ObjectNotFound, _msg.GetMsg(20085), 2020);
                return result;
            }

            var output = new OutCollectionInfo();
            // The where clause is built from the parsed long, so only digits and an optional minus
            // sign are appended. For Id 42 it reads "log.id = 42", and page 1 with size 1 asks for
            // a single row.
            var logsResult = _orgEngine.GetOrgLogs(ref output, 1, 1, "", "", "", "", false, false, false, "log.id = " + logId.ToString(CultureInfo.InvariantCulture), "", "");

            var data = logsResult?.FirstOrDefault();
            if (data == null)
            {
                result.SetError(Errors.ErrorType.ObjectNotFound, _msg.GetMsg(20085), 2020);
                return result;
            }
            result.Log = data;

            return result;
        }
    }
}
