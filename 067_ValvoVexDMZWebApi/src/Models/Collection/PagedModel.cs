/*
 * Builds paged collection models. Build creates the model, adds the items, and copies page number,
 * page size and total count from the paged result, leaving Sorting empty for the caller to fill.
 * When the hypermedia feature toggle is on, the model is a PagedResourceModel subclass so links
 * can be attached; otherwise it is a plain PagedModel.
 */
using System.Collections.Generic;
using FeatureToggle.Core.Fluent;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Sorting;
using ValvoVex.DMZ.WebApi.Infrastructure.Features;
using ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia.Models;
using Newtonsoft.Json;

namespace ValvoVex.DMZ.WebApi.Models.Collection
{
    public static class PagedModel
    {
        public static PagedModel<TItem> Build<TItem>(
            IPagedResult pagedResult,
            IEnumerable<TItem> items
        )
        {
            var model = CreateModel<TItem>();
            model.Items.AddRange(items);

            model.Paging.Page = pagedResult.ActualPageNumber;
            model.Paging.PerPage = pagedResult.CalculatedPageSize;
            model.Paging.TotalItems = pagedResult.TotalItems;

            return model;
        }

        private static PagedModel<TItem> CreateModel<TItem>()
        {
            return Is<HypermediaFeature>.Enabled
                ? (PagedModel<TItem>) new PagedResourceModel<TItem>()
                : new PagedModel<TItem>();
        }
    }

    public class PagedModel<T> : CollectionModel<T>, IPagedModel
    {
        /// <summary>
        /// Order 900 and 901 place paging and then sorting after members with a lower Order or
        /// none, at the end of the JSON.
        /// </summary>
        [JsonProperty(Order = 900)]
        public PagingInfoModel Paging { get; set; } = new PagingInfoModel();

        [JsonProperty(Order = 901)]
        public IList<SortFieldDto> Sorting { get; set; } = new List<SortFieldDto>();
    }
}
