/*
 * Answers a single-file details request by asking the file engine for the file by id. On success
 * it maps the file into a FileDto on the result. Otherwise it copies the engine's last error code
 * and description into the result, using a small table to turn known codes into error types. The
 * constructor resets the current user's folder state, so every instance clears that state as it is
 * built.
 */
using System.Collections.Generic;
using AutoMapper;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Files
{
    public class GetFileDetailsHandler : IRequestHandler<FileRequest, FileDetailsResult>
    {
        private readonly IFileEngine _fileEngine;
        private readonly IGlobalEngine _globalEngine;

        /// <summary>
        /// Engine error codes that this handler reports as NotFound; both listed codes get the same
        /// type here, while other handlers map 2020 differently.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodesToErrorTypes = new Dictionary<int, ErrorType>
        {
            {2058, ErrorType.NotFound},
            {2020, ErrorType.NotFound},
        };

        public GetFileDetailsHandler(IFileEngine fileEngine, IGlobalEngine globalEngine, ICurrentUser currentUser)
        {
            _fileEngine = fileEngine;
            _globalEngine = globalEngine;

            // Files are never owned by folders, and API returns detail need sense of folder context
            currentUser.ResetFolderState();
        }

        public FileDetailsResult Handle(FileRequest request)
        {
            var result = new FileDetailsResult();
            var file = _fileEngine.FileGetDetails(request.Id);

            // A null file is the engine's failure signal; the reason is then read from the global
            // engine's last error rather than from this call.
            if (file is null)
            {
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodesToErrorTypes);
            }
            else
            {
                result.File = Mapper.Map<FileDto>(file);
            }

            return result;
        }
    }
}
