/*
 * Handles a request to create a public link for a file by passing the file id, expiration value
 * and type, and download limit to the public-link engine. A null return from the engine is the
 * only failure signal. On failure, the error code and description are read from the global engine
 * and translated through the code map into the result.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.PublicLink;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.ClassLib;
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;

namespace ValvoVex.DMZ.Application.PublicLink
{
    public class CreateFilePublicLinkHandler : IRequestHandler<CreateFilePublicLinkRequest, FilePublicLinkResult>
    {       
        private readonly IPublicLinkEngine _filePublicLinkEngine;
        private readonly IGlobalEngine _globalEngine;

        /// <summary>
        /// Translates engine error codes into result error types for SetError; 2850 is mapped here
        /// but not in the delete and details handlers.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            { 2050, ErrorType.MissingRequired },
            { 2020, ErrorType.Missing },
            { 3450, ErrorType.MissingRequired },
            { 2058, ErrorType.Missing },
            { 2850, ErrorType.Invalid }
        };

        public CreateFilePublicLinkHandler(IPublicLinkEngine filePublicLinkEngine,
            IGlobalEngine globalEngine)
        {
            _filePublicLinkEngine = filePublicLinkEngine;
            _globalEngine = globalEngine;      
        }

        public FilePublicLinkResult Handle(CreateFilePublicLinkRequest request)
        {
            var result = new FilePublicLinkResult();
            var filePublicLinkDto = _filePublicLinkEngine.CreateFilePublicLink(request.FileId, request.ExpirationValue, request.ExpirationType, request.DownloadLimit);
            // The global engine's error is read straight after the failed engine call, with no
            // other engine call in between.
            if (filePublicLinkDto == null)
            {
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
            }
            else
            {
                result.FilePublicLink = filePublicLinkDto;
            }
            return result;
        }
    }
}
