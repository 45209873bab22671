/*
 * Looks up one file public link by the request's Id and FilePublicLinkId and returns it in a
 * FilePublicLinkResult. The engine returns a collection and fills an OutCollectionInfo, and only
 * the collection's first element is used. When nothing comes back, the global engine's error code
 * tells an engine failure from a plain miss. A nonzero code is mapped as in the other public-link
 * handlers, while zero means the link was simply not found.
 */
using System.Collections.Generic;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.PublicLink;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.PublicLink
{
    public class GetFilePublicLinkDetailsHandler : IRequestHandler<GetFilePublicLinkDetailsRequest, FilePublicLinkResult>
    {      
        private readonly IPublicLinkEngine _filePublicLinkEngine;
        private readonly IGlobalEngine _globalEngine;
        private readonly ISILGetMsg _msg;

        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            { 2050, ErrorType.MissingRequired },
            { 2020, ErrorType.Missing },
            { 3450, ErrorType.MissingRequired },
            { 2058, ErrorType.Missing }
        };

        public GetFilePublicLinkDetailsHandler(
            IPublicLinkEngine filePublicLinkEngine, 
            IGlobalEngine globalEngine, 
            ISILGetMsg msg)
        {          
            _filePublicLinkEngine = filePublicLinkEngine;        
            _globalEngine = globalEngine;
            _msg = msg;
        }

        public FilePublicLinkResult Handle(GetFilePublicLinkDetailsRequest request)
        {
            var result = new FilePublicLinkResult();
            var wasOut = new OutCollectionInfo();
           
            // get FilePublicLink and associated details
            var filePublicLinks = _filePublicLinkEngine.GetFilePublicLinks(ref wasOut, request.Id, request.FilePublicLinkId);
            // The null-conditional guard covers a null collection and FirstOrDefault covers an
            // empty one; both lead to the error branches below.
            var filePublicLinkDto = filePublicLinks?.FirstOrDefault();

            if (filePublicLinkDto != null)
            {
                result.FilePublicLink = filePublicLinkDto;
            }
            else if (_globalEngine.ErrorCode != 0)
            {
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
            }
            else
            {
                // Reached when, for example, the engine returns an empty list and ErrorCode is 0.
                // The result then gets the Missing type, a localized message and code 2020, set
                // directly rather than through the map.
                result.SetError(ErrorType.Missing, _msg.GetMsg(30547), 2020);
            }

            return result;
        }
    }
}
