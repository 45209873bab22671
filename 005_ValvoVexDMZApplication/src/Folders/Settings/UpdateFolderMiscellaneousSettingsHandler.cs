/*
 * Updates a folder's miscellaneous flags (history hiding, thumbnails, overwrite, unique names) and
 * its custom file sort field, optionally down its subfolders. Handle rejects empty requests and
 * runs the base cascade. DoUpdate rebuilds the current settings from the folder's details,
 * converting their integer flags to booleans. It then overlays the fields the request marks for
 * change and sends them to the engine. The sort field is passed by reference, and the starting
 * folder's settings, with the sort value from that reference, become the result.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Folders.Settings;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Folders.Settings
{
    public class UpdateFolderMiscellaneousSettingsHandler
        : BaseUpdateFolderSettingsHandler<UpdateFolderMiscellaneousRequest>,
            IRequestHandler<UpdateFolderMiscellaneousRequest,
                UpdateFolderMiscellaneousSettingsResult>
    {
        private readonly IGlobalEngine _globalEngine;
        private readonly IFolderEngine _folderEngine;
        private readonly ISILGetMsg _getMsg;

        private FolderMiscellaneousSettingsDto _resultInfo;

        /// <summary>
        /// Engine error codes listed here are mapped to result error types when the update fails.
        /// </summary>
        private readonly Dictionary<int, Contracts.Result.Errors.ErrorType> _errorCodeMap = new Dictionary
            <int, Contracts.Result.Errors.ErrorType>
        {
            {
                2020, Contracts.Result.Errors.ErrorType.ErrorOccurred
            },
            {
                2850, Contracts.Result.Errors.ErrorType.InvalidSettings
            },
            {
                2056, Contracts.Result.Errors.ErrorType.ErrorOccurred
            },
            {
                2092, Contracts.Result.Errors.ErrorType.FolderNotFound
            }
        };

        public UpdateFolderMiscellaneousSettingsHandler(IFolderEngine folderEngine,
            IGlobalEngine globalEngine, ISILGetMsg getMsg) : base(folderEngine)
        {
            _globalEngine = globalEngine;
            _folderEngine = folderEngine;
            _getMsg = getMsg;
        }

        public UpdateFolderMiscellaneousSettingsResult Handle(
            UpdateFolderMiscellaneousRequest message)
        {
            var result = new UpdateFolderMiscellaneousSettingsResult();

            if (!message.HasFieldsToUpdate())
            {
                // Fails with InvalidInput and a message fetched by id when the request changes
                // nothing.
                result.SetError(Contracts.Result.Errors.ErrorType.InvalidInput,
                    _getMsg.GetMsg(90003));
                return result;
            }

            if (UpdateFolder(message.Id, message, message.ApplyToSubfolders))
                result.FolderMiscellaneousSettings = _resultInfo;
            else
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);

            return result;
        }

        protected override bool DoUpdate(int folderId, string folderPathHash,
            UpdateFolderMiscellaneousRequest message)
        {
            // Settings come from the folder details rather than from a dedicated settings read; a
            // missing folder makes this folder, and so the whole request, fail.
            var folderInfo = _folderEngine.FolderGetDetails(folderId, folderPathHash);
            if (folderInfo == null)
                return false;
            // Each integer flag becomes a bool via SILUtility.IntToBool, and CustomSortField is
            // cast straight to FileListSortField, so its numbers must line up with the enum.
            var resultInfo = new FolderMiscellaneousSettingsDto
            {
                HideHistory = SILUtility.IntToBool(folderInfo.HideHistory),
                CreateThumbnails = SILUtility.IntToBool(folderInfo.Thumbnails),
                AllowFileOverwrite = SILUtility.IntToBool(folderInfo.AllowFileOverwrite),
                EnforceUniqueFilenames = SILUtility.IntToBool(folderInfo.EnforceUniqueFilenames),
                CustomSortField = (FileListSortField)folderInfo.CustomSortField
            };
            if (message.ShouldChangeHideHistory())
                resultInfo.HideHistory = message.HideHistory.Value;
            if (message.ShouldChangeCreateThumbnails())
                resultInfo.CreateThumbnails = message.CreateThumbnails.Value;
            if (message.ShouldChangeAllowFileOverwrite())
                resultInfo.AllowFileOverwrite = message.AllowFileOverwrite.Value;
            if (message.ShouldChangeEnforceUniqueFilenames())
                resultInfo.EnforceUniqueFilenames = message.EnforceUniqueFilenames.Value;
            if (message.ShouldChangeCustomSortField())
                resultInfo.CustomSortField = message.CustomSortField.Value;
            // Held in a local because a ref argument needs a variable; the engine can write a
            // different value back through it.
            var customFieldSort = (int)resultInfo.CustomSortField;
            // EnforceUniqueFilenames is passed before AllowFileOverwrite, the reverse of the
            // initializer above; swapping the two would flip those settings without any type
            // error.
            var updated = _folderEngine.FolderChangeMiscellaneousSettings(
                folderId, folderPathHash,
                resultInfo.HideHistory,
                resultInfo.CreateThumbnails,
                resultInfo.EnforceUniqueFilenames,
                resultInfo.AllowFileOverwrite,
                ref customFieldSort);
            if (folderId == message.Id && updated)
            {
                _resultInfo = resultInfo;
                // _resultInfo is the same object as resultInfo; its sort field is overwritten with
                // the value returned through ref.
                _resultInfo.CustomSortField = (FileListSortField)customFieldSort;
            }
            return updated;
        }
    }
}
