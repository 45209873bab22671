/*
 * Returns one folder's details: it fetches the folder from the folder engine, sets IsShared from a
 * second engine call and maps the folder to FolderDto. When the engine returns null, the error
 * code and description come from the global engine instead.
 */
namespace ValvoVex.DMZ.Application.Folders
{
    using System.Collections.Generic;
    using AutoMapper;
    using ValvoVex.DMZ.Application.Contracts.Folders;
    using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
    using ValvoVex.DMZ.Application.Contracts.Result;
    using ValvoVex.DMZ.Application.Contracts.Result.Errors;
    using ValvoVex.DMZ.ClassLib;

    public class GetFolderDetailsHandler : IRequestHandler<FolderRequest, FolderDetailsResult>
    {
        private readonly IFolderEngine _folderEngine;
        private readonly IGlobalEngine _globalEngine;

        /// <summary>
        /// Engine error codes 2056 and 2020 are given ErrorType.Forbidden when SetError builds the
        /// result.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            { 2056, ErrorType.Forbidden },
            { 2020, ErrorType.Forbidden },
        };

        public GetFolderDetailsHandler(IFolderEngine folderEngine, IGlobalEngine globalEngine)
        {
            this._folderEngine = folderEngine;
            this._globalEngine = globalEngine;
        }

        public FolderDetailsResult Handle(FolderRequest request)
        {
            var result = new FolderDetailsResult();
            var folderId = request.Id;

            var folder = this._folderEngine.FolderGetDetails(folderId);

            if (folder != null)
            {
                // IsShared is set on the engine object before mapping, so FolderDto carries it.
                folder.IsShared = this._folderEngine.IsFolderShared(folderId);
                result.Folder = Mapper.Map<SILFolder, FolderDto>(folder);
            }
            else
            {
                result.SetError(this._globalEngine.ErrorCode, this._globalEngine.ErrorDescription, this._errorCodeMap);
            }

            return result;
        }
    }
}
