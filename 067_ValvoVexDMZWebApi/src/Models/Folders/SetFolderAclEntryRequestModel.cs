namespace ValvoVex.DMZ.WebApi.Models.Folders
{
    /// <summary>
    ///     Defines the <see cref="SetFolderAclEntryRequestModel" />
    /// </summary>
    public class SetFolderAclEntryRequestModel : BaseUpdateFolderAclEntryRequestModel
    {
        /// <summary>
        ///     Gets or sets the NotificationMessage
        /// </summary>
        public string NotificationMessage { get; set; }
    }
}
