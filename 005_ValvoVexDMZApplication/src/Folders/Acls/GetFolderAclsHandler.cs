/*
 * Fetches a single access entry of a folder, addressed by the prefixed entry id that the id
 * manager issues. Handle parses the incoming id and rejects it when no bare id or known type can
 * be recovered. It then asks the folder engine for the entry details and stamps the returned entry
 * with a freshly built prefixed id. When the engine returns nothing, the failure is described by
 * the global engine's last error code, mapped through _errorCodeMap.
 */
using ValvoVex.DMZ.Application.Contracts.Folders.Acls;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Result;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Folders.Acls
{
    public class GetFolderAclsHandler : IRequestHandler<FolderAclRequest, GetFolderAclResult>
    {
        private readonly IFolderEngine _folderEngine;
        private readonly IGlobalEngine _globalEngine;
        private readonly ISILGetMsg _silGetMsg;
        private readonly IFolderAclsIdManager _folderAclsIdManager;

        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            { 2056, ErrorType.NotFound },
            { 2020, ErrorType.NotFound }
        };

        public GetFolderAclsHandler(IFolderEngine folderEngine, IGlobalEngine globalEngine, ISILGetMsg silGetMsg, IFolderAclsIdManager folderAclsIdManager)
        {
            _folderEngine = folderEngine;
            _globalEngine = globalEngine;
            _silGetMsg = silGetMsg;
            _folderAclsIdManager = folderAclsIdManager;
        }

        public GetFolderAclResult Handle(FolderAclRequest request)
        {
            var result = new GetFolderAclResult();

            var folderAclEntry = _folderAclsIdManager.ParseId(request.EntryId);

            // Both checks are needed: "user!" alone parses to a User with an empty Id, while an
            // unprefixed id keeps its text but gets an Undefined type.
            if (string.IsNullOrEmpty(folderAclEntry.Id) || folderAclEntry.Type == FolderAclEntryTypeEnum.Undefined)
            {
                result.SetError(ErrorType.Validation, _silGetMsg.GetMsg(30205));
                return result;
            }

            var folderAcl = _folderEngine.FolderUserGetEntryDetails(request.Id, folderAclEntry.Id, folderAclEntry.Type);

            if (folderAcl != null)
            {
                result.FolderAcl = folderAcl;
                // The id is rebuilt from the returned entry, so an implicit home-folder user can
                // come back as "home!..." even if the request used "user!...".
                result.FolderAcl.EntryId = _folderAclsIdManager.GetNewId(result.FolderAcl);
            }
            else
            {
                // A null entry is the only failure signal, so the details come from the global
                // engine.
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
            }

            return result;
        }
    }
}
