/*
 * Supplies the folder "self" link that SimpleFolderModel declares: it is always allowed and points
 * to FoldersController.Get for the folder's Id.
 */
using System;

using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.WebApi.Controllers;
using ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia;
using ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia.Models;
using ValvoVex.DMZ.WebApi.Infrastructure.LinkBuilder;

namespace ValvoVex.DMZ.WebApi.Models.Folders
{

    /// <summary>
    /// Folder details operation.
    /// </summary>
    /// <seealso cref="T:ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia.IResourceOperation" />
    public class FolderDetailsOperation : IResourceOperation
    {
        /// <inheritdoc />
        public bool CanExecute(IResourceModel model)
        {
            // No permission check here, so the link is offered for every model.
            return true;
        }

        /// <inheritdoc />
        public Uri GetUrl(IApiLinkBuilder linkBuilder, IResourceModel model)
        {
            // The cast throws InvalidCastException unless the model is a SimpleFolderModel or a
            // subclass such as FolderDetailsModel.
            var folder = (SimpleFolderModel)model;
            return linkBuilder.GetLink<FoldersController>(fc => fc.Get(new FolderRequest(folder.Id)));
        }

        /// <inheritdoc />
        public HttpMethodEnum HttpMethod { get; }
    }

}
