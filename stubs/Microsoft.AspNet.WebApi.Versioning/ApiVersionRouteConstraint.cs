using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Routing;

namespace Microsoft.Web.Http.Routing
{
    /// <summary>
    /// The "apiVersion" inline route constraint: the route value must be an API version, and one
    /// that an action of the route answers ("v1" matches [ApiVersion("1.0")], "v2" does not).
    /// </summary>
    public sealed class ApiVersionRouteConstraint : IHttpRouteConstraint
    {
        private const string ActionsDataTokenKey = "actions";
        private const string RequestedVersionKey = "MS_RequestedApiVersion";

        public bool Match(HttpRequestMessage request, IHttpRoute route, string parameterName, IDictionary<string, object> values, HttpRouteDirection routeDirection)
        {
            if (!values.TryGetValue(parameterName, out object value) || !ApiVersion.TryParse(value as string, out ApiVersion requested))
            {
                return false;
            }
            if (routeDirection == HttpRouteDirection.UriGeneration)
            {
                return true;
            }

            if (route?.DataTokens != null
                && route.DataTokens.TryGetValue(ActionsDataTokenKey, out object actions)
                && actions is IEnumerable<HttpActionDescriptor> descriptors
                && !descriptors.Any(action => ApiVersion.Of(action).Contains(requested)))
            {
                return false;
            }

            if (request != null)
            {
                request.Properties[RequestedVersionKey] = requested;
            }
            return true;
        }
    }
}
