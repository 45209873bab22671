/*
 * Updates the current org's log retention and archive-logs settings, and only org admins or higher
 * may do so. A denied check returns the result with whatever IsAllowedToUseEndpoint set on it. If
 * the engine call fails, the code and text left on IGlobalEngine are mapped through _errorCodeMap.
 * On success, the response is built from the request itself, not re-read from the engine.
 */
using System.Collections.Generic;
using AutoMapper;
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Settings.Miscellaneous.Aging;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Settings.Miscellaneous.Aging
{
    public class LogsSettingsUpdateHandler : BaseCheckPermissionHandler, IRequestHandler<LogsSettingsUpdateRequest, LogsSettingsUpdateUpdateResult>
    {
        private readonly ICurrentUser _currentUser;
        private readonly IOrgEngine _orgEngine;
        private readonly IGlobalEngine _globalEngine;

        /// <summary>
        /// Only codes 2020 and 2510 get a specific error type here. Other codes are left to
        /// SetError.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            { 2020, ErrorType.BadRequest },
            { 2510, ErrorType.UnprocessableEntity }
        };

        public LogsSettingsUpdateHandler(
            ICurrentUser currentUser,
            IOrgEngine orgEngine,
            IGlobalEngine globalEngine,
            ISILGetMsg i18N
        ) : base(i18N)
        {
            _currentUser = currentUser;
            _orgEngine = orgEngine;
            _globalEngine = globalEngine;
        }

        public LogsSettingsUpdateUpdateResult Handle(LogsSettingsUpdateRequest request)
        {
            LogsSettingsUpdateUpdateResult result = new LogsSettingsUpdateUpdateResult();

            if (IsAllowedToUseEndpoint(result, () => _currentUser.IsOrgAdminOrHigher()) == false)
                return result;

            if (!_orgEngine.InstChangeLogRetention(_currentUser.InstID, request.LogRetention, request.ArchiveLogs))
            {
                result.SetError(
                    _globalEngine.ErrorCode,
                    _globalEngine.ErrorDescription,
                    _errorCodeMap);
            }
            else
            {
                // Maps the incoming request with AutoMapper's static Mapper, so the returned
                // settings echo the values that were sent.
                result.LogsSettings = Mapper.Map<LogsSettingsUpdateRequest, LogsSettingsDto>(request);
            }

            return result;
        }
    }
}
