using System;

using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.WebApi.Controllers;
using ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia;
using ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia.Models;
using ValvoVex.DMZ.WebApi.Infrastructure.LinkBuilder;

namespace ValvoVex.DMZ.WebApi.Models.Folders
{
    /// <summary>
    /// Delete Folder operation.
    /// </summary>
    public class FolderDeleteOperation : IResourceOperation
    {
        /// <inheritdoc />
        /// <summary>
        /// Indicates whether it is okay to DELETE a specified folder.
        /// </summary>
        /// <param name="model">The folder model.</param>
        /// <returns>True if the folder permission of the current user allows deleting it.</returns>
        public bool CanExecute(IResourceModel model)
        {
            // The delete link is offered only when the folder permission allows deletion. The
            // check reads the FolderDto held in context data, not the model's own Permission
            // property.
            var folder = model.ContextData<FolderDto>();
            return folder.Permission.CanDelete;
        }

        /// <inheritdoc />
        /// <summary>
        /// Gets the URL for deleting a specified folder.
        /// </summary>
        /// <param name="linkBuilder">Link builder to generate endpoint URL.</param>
        /// <param name="model">Folder object model.</param>
        /// <returns>The URL for deleting a specified folder</returns>
        public Uri GetUrl(IApiLinkBuilder linkBuilder, IResourceModel model)
        {
            // Any model that is not a SimpleFolderModel or subclass throws InvalidCastException
            // here.
            var folder = (SimpleFolderModel)model;
            return linkBuilder.GetLink<FoldersController>(fc => fc.Delete(new FolderRequest(folder.Id)));
        }

        /// <inheritdoc />
        public HttpMethodEnum HttpMethod { get; } = HttpMethodEnum.DELETE;
    }
}
