/*
 * Action filter that, after an action runs, adds hypermedia links when the response holds a
 * resource model as object content. The link processor is fetched from the request's configured
 * dependency resolver. When it cannot be resolved as a HypermediaLinkProcessor, the response
 * passes on unchanged.
 */
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http.Cors;
using System.Web.Http.Dependencies;
using System.Web.Http.Filters;
using ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia.Models;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia
{
    public class HypermediaResponseEnhancerAttribute : ActionFilterAttribute
    {
        public override Task OnActionExecutedAsync(HttpActionExecutedContext actionExecutedContext, CancellationToken cancellationToken)
        {
            // Null responses, non-object content and values that are not IResourceModel are
            // skipped.
            if (actionExecutedContext.Response != null && actionExecutedContext.Response.Content is ObjectContent objectContent &&
                objectContent.Value is IResourceModel model)
            {
                var processor = GetDependencyResolver(actionExecutedContext).
                    GetService(typeof(HypermediaLinkProcessor)) as HypermediaLinkProcessor;

                processor?.EnhanceResponse(model);
            }

            // The model is changed in place before the base call, so serialization later sees the
            // added links.
            return base.OnActionExecutedAsync(actionExecutedContext, cancellationToken);
        }

        private static IDependencyResolver GetDependencyResolver(HttpActionExecutedContext actionExecutedContext)
        {
            return actionExecutedContext.
                Request.
                GetRequestContext().
                Configuration.
                DependencyResolver;
        }
    }


}
