/*
 * Updates a folder's notification settings, optionally down its subfolders. Handle rejects empty
 * requests and runs the base cascade. DoUpdate reads the folder's current note settings and takes
 * each value from the request when it is marked for change, otherwise from the current settings.
 * It derives the notification types that go with changed times and writes everything in one engine
 * call. The starting folder's final values are returned through _resultInfo.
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
    public class UpdateFolderNotificationSettingsHandler
        : BaseUpdateFolderSettingsHandler<UpdateFolderNotificationSettingsRequest>,
            IRequestHandler<UpdateFolderNotificationSettingsRequest,
                UpdateFolderNotificationSettingsResult>
    {
        private readonly IGlobalEngine _globalEngine;
        private readonly IFolderEngine _folderEngine;
        private readonly ISILGetMsg _getMsg;
        
        private FolderNotificationSettingsDto _resultInfo;

        /// <summary>
        /// Engine error codes listed here map to result error types on failure.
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
                2075, Contracts.Result.Errors.ErrorType.InvalidSettings
            },
            {
                2071, Contracts.Result.Errors.ErrorType.InvalidSettings
            }
        };

        public UpdateFolderNotificationSettingsHandler(IFolderEngine folderEngine,
            IGlobalEngine globalEngine, ISILGetMsg getMsg) : base(folderEngine)
        {
            _globalEngine = globalEngine;
            _folderEngine = folderEngine;
            _getMsg = getMsg;
        }

        public UpdateFolderNotificationSettingsResult Handle(
            UpdateFolderNotificationSettingsRequest message)
        {
            var result = new UpdateFolderNotificationSettingsResult();

            if (!message.HasFieldsToUpdate())
            {
                // When there is no field to change, the result is InvalidInput with a message
                // fetched by id, and no folder is touched.
                result.SetError(Contracts.Result.Errors.ErrorType.InvalidInput, _getMsg.GetMsg(90003));
                return result;
            }

            if (UpdateFolder(message.Id, message, message.ApplyToSubfolders))
                result.FolderNotificationSettings = _resultInfo;
            else
                result.SetError(_globalEngine.ErrorCode, _globalEngine.ErrorDescription, _errorCodeMap);

            return result;
        }

        protected override bool DoUpdate(int folderId, string folderPathHash,
            UpdateFolderNotificationSettingsRequest message)
        {
            var notificationSettingsInfo = _folderEngine.GetFolderNoteSettings(folderId, folderPathHash);
            if (notificationSettingsInfo == null)
                return false;

            // The stored type is kept unless the time changes; a new time also resets the type,
            // e.g. 15 gives Minutes.
            FolderNotificationType uploadConfirmationToSenderType = notificationSettingsInfo.UploadConfirmationToSenderType;
            var uploadConfirmationToSenderTime = notificationSettingsInfo.UploadConfirmationToSenderTime;
            if (message.ShouldChangeUploadConfirmationToSenderTime())
            {
                uploadConfirmationToSenderTime = message.UploadConfirmationToSenderTime.Value;
                ParseTimeValue(uploadConfirmationToSenderTime, out uploadConfirmationToSenderType);
            }

            FolderNotificationType newFileAlertToRecipientType = notificationSettingsInfo.NewFileAlertToRecipientType;
            var newFileAlertToRecipientTime = notificationSettingsInfo.NewFileAlertToRecipientTime;
            if (message.ShouldChangeNewFileAlertToRecipientTime())
            {
                newFileAlertToRecipientTime = message.NewFileAlertToRecipientTime.Value;
                // Same rule as for upload confirmation: the type is re-derived only when the
                // request changes the time.
                ParseTimeValue(newFileAlertToRecipientTime, out newFileAlertToRecipientType);
            }

            // Delivery receipt and notification style have no derived type, so each is simply
            // taken from the request or kept.
            var deliveryReceiptToSender = message.ShouldChangeDeliveryReceiptToSender()
                ? message.DeliveryReceiptToSender.Value
                : notificationSettingsInfo.DeliveryReceiptToSender;

            // This type is not derived from the time by ParseTimeValue; it follows its own rule
            // below.
            var alertSenderFileIsNotDownloadedTimeType = notificationSettingsInfo.AlertSenderFileIsNotDownloadedTimeType;
            var alertSenderFileIsNotDownloadedTime = notificationSettingsInfo.AlertSenderFileIsNotDownloadedTime;
            if (message.ShouldChangeAlertSenderFileIsNotDownloadedTime())
                alertSenderFileIsNotDownloadedTime = message.AlertSenderFileIsNotDownloadedTime.Value;
            // A time of -1, whether requested or already stored, always forces Off; otherwise the
            // requested type is used only when marked for change. E.g. time -1 with a requested
            // Minutes gives Off, time 30 with a requested type uses that type, and time 30 with no
            // requested type keeps the stored one.
            if (message.ShouldChangeAlertSenderFileIsNotDownloadedTimeType() || alertSenderFileIsNotDownloadedTime == -1)
            {
                alertSenderFileIsNotDownloadedTimeType = alertSenderFileIsNotDownloadedTime == -1
                    ? FolderNotificationType.Off
                    : message.AlertSenderFileIsNotDownloadedTimeType.Value;
            }
            var notificationStyle = message.ShouldChangeNotificationStyle()
                ? message.NotificationStyle.Value
                : notificationSettingsInfo.NotificationStyle;
            // The engine call takes this by reference, so it must be a local; it starts at -2.
            var folderLevel = -2;

            var updated = _folderEngine.FolderChangeNoteSettings(
                folderId, folderPathHash, uploadConfirmationToSenderType,
                uploadConfirmationToSenderTime, newFileAlertToRecipientType,
                newFileAlertToRecipientTime, deliveryReceiptToSender,
                alertSenderFileIsNotDownloadedTimeType,
                alertSenderFileIsNotDownloadedTime,
                notificationStyle, true, ref folderLevel);
            // Only the starting folder's successful write fills the result, and the derived types
            // for upload confirmation and new file alert are not copied into it.
            if (folderId == message.Id && updated)
            {
                _resultInfo = new FolderNotificationSettingsDto
                {
                    UploadConfirmationToSenderTime = uploadConfirmationToSenderTime,
                    NewFileAlertToRecipientTime = newFileAlertToRecipientTime,
                    DeliveryReceiptToSender = deliveryReceiptToSender,
                    AlertSenderFileIsNotDownloadedTime = alertSenderFileIsNotDownloadedTime,
                    AlertSenderFileIsNotDownloadedTimeType = alertSenderFileIsNotDownloadedTimeType,
                    NotificationStyle = notificationStyle
                };
            }
            return updated;
        }

        /// <summary>
        /// Maps a time to its type: -1 to Off, 0 to Immediately, and any other value, including
        /// other negatives such as -5, to Minutes.
        /// </summary>
        private void ParseTimeValue(int time, out FolderNotificationType type)
        {
            switch (time)
            {
                case -1:
                    type = FolderNotificationType.Off;
                    break;
                case 0:
                    type = FolderNotificationType.Immediately;
                    break;
                default:
                    type = FolderNotificationType.Minutes;
                    break;
            }
        }
    }
}
