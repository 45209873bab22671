/*
 * Updates a folder's file mask list and rule, optionally down its subfolders. Handle rejects
 * requests with nothing to change, then runs the base cascade. Each DoUpdate reads that folder's
 * current mask settings, overlays only the fields the request marks for change, and writes the
 * merged settings back. The starting folder's merged settings are kept in _resultInfo and returned
 * as the result.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Folders.Settings;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Folders.Settings
{
    public class UpdateFolderFileMaskSettingsHandler
        : BaseUpdateFolderSettingsHandler<Contracts.Folders.UpdateFolderFileMasksRequest>,
            IRequestHandler<Contracts.Folders.UpdateFolderFileMasksRequest,
                UpdateFolderFileMasksSettingsResult>
    {
        private readonly IGlobalEngine _globalEngine;
        private readonly IFolderEngine _folderEngine;
        private readonly ISILGetMsg _getMsg;
        
        /// <summary>
        /// DoUpdate writes this only for the starting folder after a successful write, and Handle
        /// reads it afterwards, so the two must run in that order on the same instance.
        /// </summary>
        private FolderFileMasksSettingsDto _resultInfo;

        private readonly Dictionary<int, Contracts.Result.Errors.ErrorType> _errorCodeMap = new Dictionary
            <int, Contracts.Result.Errors.ErrorType>
        {
            {
                2020, Contracts.Result.Errors.ErrorType.ErrorOccurred
            },
            {
                2056, Contracts.Result.Errors.ErrorType.ErrorOccurred
            }
        };

        public UpdateFolderFileMaskSettingsHandler(IFolderEngine folderEngine,
            IGlobalEngine globalEngine, ISILGetMsg getMsg) : base(folderEngine)
        {
            _globalEngine = globalEngine;
            _folderEngine = folderEngine;
            _getMsg = getMsg;
        }

        public UpdateFolderFileMasksSettingsResult Handle(Contracts.Folders.UpdateFolderFileMasksRequest message)
        {
            var result = new UpdateFolderFileMasksSettingsResult();

            if (!message.HasFieldsToUpdate())
            {
                // Fails with InvalidInput and message text fetched by id from _getMsg; no engine
                // call is made.
                result.SetError(
                    Contracts.Result.Errors.ErrorType.InvalidInput,
                    _getMsg.GetMsg(90003));
                return result;
            }

            if (UpdateFolder(message.Id, message, message.ApplyToSubfolders))
                result.FolderFileMasksSettings = _resultInfo;
            else
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);

            return result;
        }

        protected override bool DoUpdate(int folderId, string folderPathHash,
            Contracts.Folders.UpdateFolderFileMasksRequest message)
        {
            // Current values are read first, so each subfolder keeps its own masks or rule for any
            // field the request leaves unchanged.
            var resultInfo = _folderEngine.GetFolderFileMasksSettings(folderId, folderPathHash);
            if (resultInfo == null)
                return false;
            if (message.ShouldChangeRule())
                resultInfo.Rule = message.Rule.Value;
            if (message.ShouldChangeMasks())
                resultInfo.Masks = message.Masks;
            // Masks are sent as one comma-joined string, e.g. ["*.txt", "*.pdf"] becomes
            // "*.txt,*.pdf".
            var masks = string.Join(",", resultInfo.Masks);
            var updated = _folderEngine.FolderChangeAllowedMasks(folderId, folderPathHash, ref masks,
                resultInfo.Rule, true);
            // Subfolder ids differ from message.Id, so their merged settings never replace the
            // result.
            if (folderId == message.Id && updated)
                _resultInfo = resultInfo;
            return updated;
        }
    }
}
