using System;
using ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia.Models;
using ValvoVex.DMZ.WebApi.Infrastructure.LinkBuilder;
using ValvoVex.DMZ.WebApi.Models;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia
{
    /// <summary>
    /// Defines a resource operation.
    /// </summary>
    public interface IResourceOperation
    {
        /// <summary>
        /// The http method required for this operation.
        /// </summary>
        HttpMethodEnum HttpMethod { get; }

        /// <summary>
        /// Checks if the operation can be executed on the given resource for the current context.
        /// </summary>
        /// <param name="model">The resource to check.</param>
        bool CanExecute(IResourceModel model);

        /// <summary>
        /// Gets the url for the current operation and the given resource.
        /// </summary>
        /// <param name="linkBuilder">The link builder used for creating the url.</param>
        /// <param name="model">The resource to build the url for.</param>
        Uri GetUrl(IApiLinkBuilder linkBuilder, IResourceModel model);
    }
}
