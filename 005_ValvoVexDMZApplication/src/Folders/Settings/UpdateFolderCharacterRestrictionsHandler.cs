/*
 * Handles a request to change which characters a folder's file and folder names may use,
 * optionally cascading to subfolders through the base class. Each per-folder DoUpdate calls the
 * engine with the request's character set, custom set, replacement flag and replacement value. On
 * success the result echoes the settings from the request itself. On failure the global engine's
 * error code and text become a result error through _errorCodeMap. No empty-request check runs
 * before the update.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Folders.Settings;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Folders.Settings
{
    public class UpdateFolderCharacterRestrictionsHandler
        : BaseUpdateFolderSettingsHandler<UpdateFolderCharacterRestrictionsRequest>,
            IRequestHandler<UpdateFolderCharacterRestrictionsRequest,
                UpdateFolderCharacterRestrictionsResult>
    {
        private readonly IGlobalEngine _globalEngine;
        private readonly IFolderEngine _folderEngine;

        /// <summary>
        /// Engine error codes listed here are mapped to result ErrorType values when SetError is
        /// called; several codes share one type.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            {
                2020, ErrorType.ErrorOccurred
            },
            {
                2100, ErrorType.InvalidSettings
            },
            {
                2102, ErrorType.InvalidSettings
            },
            {
                2850, ErrorType.InvalidSettings
            },
            {
                2056, ErrorType.ErrorOccurred
            },
            {
                2090, ErrorType.FolderNotFound
            }
        };

        public UpdateFolderCharacterRestrictionsHandler(IFolderEngine folderEngine,
            IGlobalEngine globalEngine, IRequestHandler<FolderRequest, FolderDetailsResult> handler) : base(folderEngine)
        {
            _globalEngine = globalEngine;
            _folderEngine = folderEngine;
        }

        public UpdateFolderCharacterRestrictionsResult Handle(
            UpdateFolderCharacterRestrictionsRequest request)
        {
            var result = new UpdateFolderCharacterRestrictionsResult();
            // This is true only if the folder and, when ApplyToSubfolders is set, every visited
            // subfolder update successfully.
            if (UpdateFolder(request.Id, request, request.ApplyToSubfolders))
            {
                result.FolderCharacterRestrictions = new FolderCharacterRestrictionsDto
                {
                    CharSet = request.CharSet
                };
                // CustomCharSet is echoed only for Limited or Custom; for any other CharSet it
                // stays unset in the result.
                if (request.CharSet == FolderCharSetType.Limited || request.CharSet == FolderCharSetType.Custom)
                {
                    result.FolderCharacterRestrictions.CustomCharSet = request.CustomCharSet;
                }
            }
            else
            {
                // ErrorCode and ErrorDescription are read right after the failed update, before
                // any other engine call.
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);
            }
            return result;
        }

        protected override bool DoUpdate(int folderId, string folderPathHash,
            UpdateFolderCharacterRestrictionsRequest message)
        {
            return _folderEngine.FolderChangeFileFolderNameRestrictions(folderId, folderPathHash,
                message.CharSet,
                message.CustomCharSet,
                message.ReplaceIllegalCharacters,
                message.ReplacementValue, true);
        }
    }
}
