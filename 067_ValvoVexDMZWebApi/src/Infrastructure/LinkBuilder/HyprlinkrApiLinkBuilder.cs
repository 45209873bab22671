/*
 * Builds URIs to Web API controller actions from expressions that name the action and its
 * arguments. The work is delegated to Hyprlinkr's RouteLinker with ExpandObjectsRouteValuesQuery,
 * so object arguments become one route value per property.
 */
using System;
using System.Linq.Expressions;
using System.Net.Http;
using System.Web.Http;
using Ploeh.Hyprlinkr;

namespace ValvoVex.DMZ.WebApi.Infrastructure.LinkBuilder
{
    public class HyprlinkrApiLinkBuilder : IApiLinkBuilder
    {
        private readonly ICurrentHttpRequestProvider _requestProvider;

        public HyprlinkrApiLinkBuilder(ICurrentHttpRequestProvider requestProvider)
        {
            _requestProvider = requestProvider;
        }

        public Uri GetLink<T, TResult>(Expression<Func<T, TResult>> expression) where T : ApiController
        {
            return CurrentRouteLinker.GetUri(expression);
        }

        public Uri GetLink<T>(Expression<Action<T>> expression) where T : ApiController
        {
            return CurrentRouteLinker.GetUri(expression);
        }

        private RouteLinker CurrentRouteLinker
        {
            get
            {
                // A new linker is built on every access, so each link is based on the request that
                // is current at call time, not on one captured when this builder was created.
                return new RouteLinker(_requestProvider.CurrentMessage.GetUrlHelper().Request, new ExpandObjectsRouteValuesQuery());
            }
        }
    }
}
