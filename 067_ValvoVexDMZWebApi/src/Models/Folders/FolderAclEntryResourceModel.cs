using System.Collections.Generic;
using System.Dynamic;

using ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia.Models;

namespace ValvoVex.DMZ.WebApi.Models.Folders
{
    /// <summary>
    ///     Defines the <see cref="FolderAclEntryResourceModel" />
    /// </summary>
    public class FolderAclEntryResourceModel : FolderAclEntryModel, IResourceModel
    {
        /// <summary>
        ///     Gets or sets the name
        /// </summary>
        public string Name { get; set; }

        /// <inheritdoc />
        /// <summary>
        ///     Gets the Links
        /// </summary>
        public ExpandoObject Links { get; } = new ExpandoObject();

        /// <inheritdoc />
        /// <summary>
        ///     Gets or sets the ContextData
        /// </summary>
        public Dictionary<System.Type, object> ContextData { get; set; } = new Dictionary<System.Type, object>();
    }
}
