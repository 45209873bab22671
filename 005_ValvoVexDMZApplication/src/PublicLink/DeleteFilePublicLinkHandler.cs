/*
 * Deletes a file public link identified by the request's Id and LinkId through the public-link
 * engine. The engine returns false on failure, and the handler then copies the global engine's
 * error code and description into a HasErrorResult through the code map. On success the result is
 * returned with no error and no payload.
 */
using System.Collections.Generic;

using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.PublicLink;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.PublicLink
{
    public class DeleteFilePublicLinkHandler : IRequestHandler<DeleteFilePublicLinkRequest, HasErrorResult>
    {
        private readonly IPublicLinkEngine _filePublicLinkEngine;
        private readonly IGlobalEngine _globalEngine;

        /// <summary>
        /// Same mapping as the create handler minus 2850, so this map does not give a 2850 failure
        /// the Invalid type.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            { 2050, ErrorType.MissingRequired },
            { 2020, ErrorType.Missing },
            { 3450, ErrorType.MissingRequired},
            { 2058, ErrorType.Missing}
        };

        public DeleteFilePublicLinkHandler(
            IPublicLinkEngine filePublicLinkEngine,
            IGlobalEngine globalEngine)
        {
            _filePublicLinkEngine = filePublicLinkEngine;
            _globalEngine = globalEngine; 
        }

        public HasErrorResult Handle(DeleteFilePublicLinkRequest request)
        {
            var result = new HasErrorResult();
            if (!_filePublicLinkEngine.DeleteFilePublicLink(request.Id, request.LinkId))
            {
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
            }
            return result;
        }
    }
}
