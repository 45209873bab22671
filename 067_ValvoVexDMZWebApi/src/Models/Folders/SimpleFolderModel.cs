using System;
using System.Collections.Generic;
using System.Xml.Serialization;

using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia.Models;
using ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia;
using System.Dynamic;

namespace ValvoVex.DMZ.WebApi.Models.Folders
{
    /// <summary>
    ///     Defines the <see cref="SimpleFolderModel" />
    /// </summary>
    [TransitionsTo("self", typeof(FolderDetailsOperation))]
    [TransitionsTo("delete", typeof(FolderDeleteOperation))]
    public class SimpleFolderModel : IResourceModel
    {
        /// <summary>
        ///     Gets or sets the Id
        /// </summary>
        public int Id { get; set; }

        /// <summary>
        ///     Gets or sets the parent folder Id
        /// </summary>
        public int ParentId { get; set; }

        /// <summary>
        ///     Gets or sets the Name
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        ///     Gets or sets the last content change time
        /// </summary>
        public DateTime LastContentChangeTime { get; set; }

        /// <summary>
        ///     Gets or sets the folder type.
        /// </summary>
        public FolderTypeEnum FolderType { get; set; }

        /// <summary>
        ///     Gets or sets the folder path.
        /// </summary>
        public string Path { get; set; }

        /// <summary>
        ///     Gets or sets whether folder is shared
        /// </summary>
        public bool IsShared { get; set; }

        /// <summary>
        ///     Gets or sets the folder permission.
        /// </summary>
        public IFolderPermission Permission { get; set; }

        /// <summary>
        ///     Gets or sets the subfolder count.
        /// </summary>
        public int SubfolderCount { get; set; }

        /// <summary>
        ///     Gets or sets the total file count.
        /// </summary>
        public int TotalFileCount { get; set; }

        /// <summary>
        ///     Gets or sets the shared users count.
        /// <remarks>
        ///     Note: only maintained for shared folders, and does not include implicit sharing.
        /// </remarks>
        /// </summary>
        public int SharedWithUsersCount { get; set; }

        /// <summary>
        ///     Gets or sets the shared groups count.
        /// </summary>
        /// <remarks>
        ///     Note: only maintained for shared folders, and does not include implicit sharing.
        /// </remarks>
        public int SharedWithGroupsCount { get; set; }

        /// <inheritdoc />
        public ExpandoObject Links { get; } = new ExpandoObject();

        /// <inheritdoc />
        public Dictionary<Type, object> ContextData { get; set; }
    }
}
