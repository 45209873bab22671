/*
 * Updates a folder's maintenance settings (cleanup, new-file display days and quota), optionally
 * down its subfolders. Handle rejects empty requests, then runs the base cascade. Each DoUpdate
 * loads that folder's current maintenance settings, replaces the groups the request marks for
 * change, and sends the merged values to the engine as strings. The starting folder's merged
 * settings become the result through _resultInfo, which is set only after its write succeeds.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Folders.Settings;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Folders.Settings
{
    public class UpdateFolderMaintenanceSettingsHandler
        : BaseUpdateFolderSettingsHandler<UpdateFolderMaintenanceRequest>,
            IRequestHandler<UpdateFolderMaintenanceRequest,
                UpdateFolderMaintenanceSettingsResult>
    {
        private readonly IGlobalEngine _globalEngine;
        private readonly IFolderEngine _folderEngine;
        private readonly ISILGetMsg _getMsg;

        private FolderMaintenanceSettingsDto _resultInfo;

        /// <summary>
        /// Maps the engine error codes listed here to result error types for SetError.
        /// </summary>
        private readonly Dictionary<int, ErrorType> _errorCodeMap = new Dictionary<int, ErrorType>
        {
            {
                2020, ErrorType.ErrorOccurred
            },
            {
                2850, ErrorType.InvalidSettings
            },
            {
                2056, ErrorType.ErrorOccurred
            },
            {
                2083, ErrorType.InvalidSettings
            },
            {
                2088, ErrorType.InvalidSettings
            },
            {
                2085, ErrorType.InvalidSettings
            },
            {
                2086, ErrorType.InvalidSettings
            }
        };

        public UpdateFolderMaintenanceSettingsHandler(IFolderEngine folderEngine,
            IGlobalEngine globalEngine, ISILGetMsg getMsg) : base(folderEngine)
        {
            _globalEngine = globalEngine;
            _folderEngine = folderEngine;
            _getMsg = getMsg;
        }

        public UpdateFolderMaintenanceSettingsResult Handle(
            UpdateFolderMaintenanceRequest message)
        {
            var result = new UpdateFolderMaintenanceSettingsResult();

            if (!message.HasFieldsToUpdate())
            {
                // A request with no field to change fails with InvalidInput before any folder is
                // touched.
                result.SetError(ErrorType.InvalidInput, _getMsg.GetMsg(90003));
                return result;
            }

            if (UpdateFolder(message.Id, message, message.ApplyToSubfolders))
                result.FolderMaintenanceSettings = _resultInfo;
            else
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);

            return result;
        }

        protected override bool DoUpdate(int folderId, string folderPathHash,
            UpdateFolderMaintenanceRequest message)
        {
            // Current values are the base, so fields absent from the request keep each folder's
            // own values.
            var resultInfo = _folderEngine.GetFolderMaintenanceSettings(folderId, folderPathHash);
            if (resultInfo == null)
                return false;
            if (message.ShouldChangeDisplayNewFilesForDays())
                resultInfo.DisplayNewFilesForDays = message.DisplayNewFilesForDays.Value;
            // FolderCleanup and FolderQuota are replaced as whole objects, so every member of a
            // changed group is taken from the request.
            if (message.ShouldChangeFolderCleanup())
                resultInfo.FolderCleanup = message.FolderCleanup;
            if (message.ShouldChangeFolderQuota())
                resultInfo.FolderQuota = message.FolderQuota;
            // Every value goes to the engine as text: the cleanup flag is "2" when enabled and "0"
            // when not, numbers use ToString (e.g. 30 days becomes "30"), and the subfolder quota
            // flag goes through SILUtility.BoolToStr.
            var updated = _folderEngine.FolderChangeMaintenanceSettings(
                folderId, folderPathHash,
                resultInfo.FolderCleanup.IsCleanupEnabled ? "2" : "0",
                resultInfo.FolderCleanup.DeleteOldFilesAfterDays.ToString(),
                resultInfo.FolderCleanup.DeleteEmptySubfoldersAfterDays.ToString(),
                resultInfo.DisplayNewFilesForDays.ToString(),
                resultInfo.FolderQuota.Quota.ToString(),
                resultInfo.FolderQuota.QuotaLevel.ToString(),
                SILUtility.BoolToStr(resultInfo.FolderQuota.ApplyToFilesInSubfolders));

            // Only the starting folder's successful write sets the result; subfolders never do.
            if (folderId == message.Id && updated)
                _resultInfo = resultInfo;
            return updated;
        }
    }
}
