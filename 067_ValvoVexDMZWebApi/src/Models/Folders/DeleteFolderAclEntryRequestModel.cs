using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.WebApi.Infrastructure.Attributes;

namespace ValvoVex.DMZ.WebApi.Models.Folders
{
    /// <summary>
    ///     Defines the <see cref="DeleteFolderAclEntryRequestModel" />
    /// </summary>
    public class DeleteFolderAclEntryRequestModel
    {

        /// <summary>
        ///     Gets or sets the Type
        /// </summary>
        [SwaggerIncludeEnumValue(FolderAclEntryTypeEnum.User)]
        [SwaggerIncludeEnumValue(FolderAclEntryTypeEnum.Group)]
        public FolderAclEntryTypeEnum? Type { get; set; }

        /// <summary>
        ///     Gets or sets the Id
        /// </summary>
        public string Id { get; set; }

    }
}
