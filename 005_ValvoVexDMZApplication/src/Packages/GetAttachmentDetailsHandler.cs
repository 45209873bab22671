/*
 * Looks up the details of a temporary attachment and maps them to a file DTO. After the permission
 * check, the file engine returns the attachment or null. On null, the global engine's error code
 * and description go into the result together with the code map, and File is left unset.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Packages;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Packages
{
    public class GetAttachmentDetailsHandler : BaseCheckPermissionHandler,
        IRequestHandler<AttachmentRequest, FileDetailsResult>
    {
        private readonly IFileEngine _fileEngine;
        private readonly IGlobalEngine _globalEngine;
        private readonly ICurrentUser _currentUser;

        /// <summary>
        /// Only code 2058 is listed, mapped to Forbidden; the whole map is handed to SetError along
        /// with the engine's code.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodesToErrorTypes = new Dictionary<int, ErrorType>
        {
            { 2058, ErrorType.Forbidden },
        };

        public GetAttachmentDetailsHandler(
            IFileEngine fileEngine,
            IGlobalEngine globalEngine,
            ICurrentUser currentUser,
            ISILGetMsg silGetMsg)
            : base(silGetMsg)
        {
            _fileEngine = fileEngine;
            _globalEngine = globalEngine;
            _currentUser = currentUser;
        }

        public FileDetailsResult Handle(AttachmentRequest request)
        {
            var result = new FileDetailsResult();
            if (!IsAllowedToUseEndpoint(result, () => !_currentUser.IsSysAdminOrHigher() && !_currentUser.IsSysAdminActingAsAnOrgAdmin()))
            {
                return result;
            }
            var file = _fileEngine.FileTempAttachmentGetDetails(request.Id);
            if (file == null)
            {
                result.SetError(
                    _globalEngine.ErrorCode,
                    _globalEngine.ErrorDescription,
                    _errorCodesToErrorTypes);
                return result;
            }
            // The static AutoMapper Mapper is used, so a mapping to FileDto must already be
            // configured when this runs.
            result.File = AutoMapper.Mapper.Map<FileDto>(file);
            return result;
        }
    }
}
