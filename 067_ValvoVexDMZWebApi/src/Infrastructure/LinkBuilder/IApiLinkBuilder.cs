using System;
using System.Linq.Expressions;
using System.Web.Http;

namespace ValvoVex.DMZ.WebApi.Infrastructure.LinkBuilder
{
    /// <summary>
    /// Defines the methods for building Url based on the routes defined in the web api.
    /// </summary>
    public interface IApiLinkBuilder
    {
        /// <summary>
        /// Builds the Url based on the given function expression.
        /// </summary>
        /// <typeparam name="TController">The controller type for which to generate the link.</typeparam>
        /// <typeparam name="TResult">The type of the result provided by the controller action.</typeparam>
        /// <param name="expression">The controller action expression for which to generate the link.</param>
        /// <returns>The url that can be used to access to controller action provided in the expression parameter.</returns>
        /// <example> GetLink&lt;BookmarksController>(c => c.GetUser("name"))</example>
        Uri GetLink<TController, TResult>(Expression<Func<TController, TResult>> expression)
            where TController : ApiController;

        /// <summary>
        /// Builds the Url based on the given action expression.
        /// </summary>
        /// <typeparam name="TController">The controller type for which to generate the link.</typeparam>
        /// <param name="expression">The controller action expression for which to generate the link.</param>
        /// <returns>The url that can be used to access to controller action provided in the expression parameter.</returns>
        /// <example> GetLink&lt;BookmarksController>(c => c.Method())</example>
        Uri GetLink<TController>(Expression<Action<TController>> expression)
            where TController : ApiController;
    }
}
