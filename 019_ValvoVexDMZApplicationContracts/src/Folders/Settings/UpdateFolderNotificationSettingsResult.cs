/*
 * Result returning the folder's notification settings, serialized by Json.NET under the name
 * folderNotificationSettings.
 */
using Newtonsoft.Json;
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Folders.Settings
{
    public class UpdateFolderNotificationSettingsResult : HasErrorResult
    {
        [JsonProperty("folderNotificationSettings")]
        public FolderNotificationSettingsDto FolderNotificationSettings { get; set; }
    }
}
