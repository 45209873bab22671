/*
 * Shared base for paging link operations. Subclasses decide whether navigation is possible and
 * which page to target. The base builds a folder-list URL with that page and the current page
 * size.
 */
using System;
using ValvoVex.DMZ.WebApi.Controllers;
using ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia;
using ValvoVex.DMZ.WebApi.Infrastructure.LinkBuilder;
using ValvoVex.DMZ.WebApi.Models;
using ValvoVex.DMZ.WebApi.Models.Collection;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia.Models
{
    public abstract class PageOperationBase : IResourceOperation
    {
        protected const int FIRST_PAGE = 1;

        public bool CanExecute(IResourceModel model)
        {
            // Direct cast: a model that does not implement IPagedModel throws
            // InvalidCastException.
            var pagedModel = (IPagedModel)model;

            return CanNavigate(pagedModel.Paging);
        }

        public Uri GetUrl(IApiLinkBuilder linkBuilder, IResourceModel model)
        {
            var pagedModel = (IPagedModel)model;

            // Every paging link points at FoldersController's Get, whatever kind of data the model
            // pages.
            return linkBuilder.GetLink<FoldersController>(fc =>
                fc.Get(new Application.Contracts.Folders.GetFolderListRequest(GetTargetPageNum(pagedModel.Paging), pagedModel.Paging.PerPage)));
        }

        protected abstract bool CanNavigate(PagingInfoModel pagedModel);
        protected abstract int GetTargetPageNum(PagingInfoModel pagedModel);

        /// <summary>
        /// No setter and no initializer, so it keeps the enum's default value.
        /// </summary>
        public HttpMethodEnum HttpMethod { get; }

        /// <summary>
        /// Last page is TotalPages, e.g. 5 for five pages.
        /// </summary>
        protected int GetLastPage(PagingInfoModel pagedModel)
        {
            return pagedModel.TotalPages;
        }
    }
}
