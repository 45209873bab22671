// Stand-in for the Microsoft.Owin.Cors NuGet package, which no registry here serves. Only the
// members this project calls, written from those callers (067 CorsConfiguration.ConfigureAppForCors:
// app.UseCors with a CorsPolicyProvider whose PolicyResolver gives the policy).

using System;
using System.Threading.Tasks;
using System.Web.Cors;
using Microsoft.Owin;
using Microsoft.Owin.Cors;

namespace Microsoft.Owin.Cors
{
    public interface ICorsPolicyProvider
    {
        Task<CorsPolicy> GetCorsPolicyAsync(IOwinRequest request);
    }

    /// <summary>
    /// Gives the policy that PolicyResolver returns for the request (none when it is unset).
    /// </summary>
    public class CorsPolicyProvider : ICorsPolicyProvider
    {
        public Func<IOwinRequest, Task<CorsPolicy>> PolicyResolver { get; set; }

        public Task<CorsPolicy> GetCorsPolicyAsync(IOwinRequest request)
        {
            return PolicyResolver != null ? PolicyResolver(request) : Task.FromResult<CorsPolicy>(null);
        }
    }

    public class CorsOptions
    {
        public ICorsPolicyProvider PolicyProvider { get; set; }

        public ICorsEngine CorsEngine { get; set; }
    }

    /// <summary>
    /// Answers CORS preflight requests itself (200 with the Access-Control-* headers, 400 when the
    /// policy refuses) and adds the headers to allowed cross-origin requests before passing them
    /// on.
    /// </summary>
    public class CorsMiddleware : OwinMiddleware
    {
        private readonly ICorsPolicyProvider _policyProvider;
        private readonly ICorsEngine _engine;

        public CorsMiddleware(OwinMiddleware next, CorsOptions options)
            : base(next)
        {
            if (options == null)
            {
                throw new ArgumentNullException(nameof(options));
            }
            _policyProvider = options.PolicyProvider ?? new CorsPolicyProvider();
            _engine = options.CorsEngine ?? new CorsEngine();
        }

        public override async Task Invoke(IOwinContext context)
        {
            CorsRequestContext corsRequest = GetCorsRequestContext(context);
            CorsPolicy policy = corsRequest != null ? await _policyProvider.GetCorsPolicyAsync(context.Request) : null;
            if (policy == null)
            {
                await Next.Invoke(context);
                return;
            }

            CorsResult result = _engine.EvaluatePolicy(corsRequest, policy);
            if (corsRequest.IsPreflight)
            {
                if (result.IsValid)
                {
                    context.Response.StatusCode = 200;
                    WriteHeaders(context, result);
                }
                else
                {
                    context.Response.StatusCode = 400;
                }
                return;
            }

            if (result.IsValid)
            {
                WriteHeaders(context, result);
            }
            await Next.Invoke(context);
        }

        private static CorsRequestContext GetCorsRequestContext(IOwinContext context)
        {
            string origin = context.Request.Headers.Get("Origin");
            if (origin == null)
            {
                return null;
            }

            var corsRequest = new CorsRequestContext
            {
                Origin = origin,
                HttpMethod = context.Request.Method,
                AccessControlRequestMethod = context.Request.Headers.Get("Access-Control-Request-Method"),
                RequestUri = context.Request.Uri,
                Host = context.Request.Host.Value,
            };
            var requestedHeaders = context.Request.Headers.GetValues("Access-Control-Request-Headers");
            if (requestedHeaders != null)
            {
                foreach (string value in requestedHeaders)
                {
                    foreach (string header in value.Split(','))
                    {
                        if (header.Trim().Length > 0)
                        {
                            corsRequest.AccessControlRequestHeaders.Add(header.Trim());
                        }
                    }
                }
            }
            return corsRequest;
        }

        private static void WriteHeaders(IOwinContext context, CorsResult result)
        {
            foreach (var header in result.ToResponseHeaders())
            {
                context.Response.Headers.Set(header.Key, header.Value);
            }
        }
    }
}

namespace Owin
{
    public static class CorsExtensions
    {
        public static IAppBuilder UseCors(this IAppBuilder app, CorsOptions options)
        {
            return app.Use(typeof(CorsMiddleware), options);
        }
    }
}
