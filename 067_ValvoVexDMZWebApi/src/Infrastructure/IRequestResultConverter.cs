/*
 * Turns handler results into Web API action results for a controller. Optional delegates map the
 * result and build a custom success response. A paged variant maps each item into a PagedModel,
 * and a helper builds parameter-validation error models.
 */
using System;
using System.Collections.Generic;
using System.Web.Http;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.WebApi.Models.Collection;
using ValvoVex.DMZ.WebApi.Models.Errors;

namespace ValvoVex.DMZ.WebApi.Infrastructure
{
    public interface IRequestResultConverter
    {
        IHttpActionResult Convert<THandlerResult, TApiResult>(ApiController controller,
            THandlerResult result,
            Func<THandlerResult, TApiResult> resultMapper,
            Func<TApiResult, IHttpActionResult> successResponseFunc = null);

        IHttpActionResult Convert<THandlerResult>(
            ApiController controller,
            THandlerResult result,
            Func<IHttpActionResult> successResponseFunc = null);

        /// <summary>
        /// The paged overload needs THandlerResult to implement IPagedResult; itemsSelector picks
        /// the items and itemMapper converts each one.
        /// </summary>
        IHttpActionResult ConvertPaged<THandlerResult, TItem, TApiResult>(ApiController controller,
            THandlerResult result,
            Func<THandlerResult, IEnumerable<TItem>> itemsSelector,
            Func<TItem, TApiResult> itemMapper,
            Func<PagedModel<TApiResult>, IHttpActionResult> successResponseFunc = null)
            where THandlerResult : IPagedResult;

        ErrorModel CreateParameterValidationError(string errorDescription, IEnumerable<ErrorItem> validationErrors);
    }
}
