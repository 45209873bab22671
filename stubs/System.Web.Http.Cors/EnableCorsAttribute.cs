// Stand-in for the Microsoft.AspNet.WebApi.Cors NuGet package (assembly System.Web.Http.Cors), which
// no registry here serves. Only the members this project calls, written from those callers (067
// CorsConfiguration.ConfigureHttpForCors: new EnableCorsAttribute("*", "*", "*") and
// config.EnableCors(attribute)).

using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Cors;
using System.Web.Http.Cors;

namespace System.Web.Http.Cors
{
    public interface ICorsPolicyProvider
    {
        Task<CorsPolicy> GetCorsPolicyAsync(HttpRequestMessage request, CancellationToken cancellationToken);
    }

    /// <summary>
    /// A CORS policy from comma-separated origins, headers and methods, "*" meaning any.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Method, AllowMultiple = false)]
    public sealed class EnableCorsAttribute : Attribute, ICorsPolicyProvider
    {
        private readonly CorsPolicy _policy = new CorsPolicy();

        public EnableCorsAttribute(string origins, string headers, string methods)
            : this(origins, headers, methods, null)
        {
        }

        public EnableCorsAttribute(string origins, string headers, string methods, string exposedHeaders)
        {
            if (string.IsNullOrEmpty(origins))
            {
                throw new ArgumentException("Origins are required.", nameof(origins));
            }
            _policy.AllowAnyOrigin = Fill(origins, _policy.Origins);
            _policy.AllowAnyHeader = Fill(headers, _policy.Headers);
            _policy.AllowAnyMethod = Fill(methods, _policy.Methods);
            Fill(exposedHeaders, _policy.ExposedHeaders);
        }

        public bool SupportsCredentials
        {
            get => _policy.SupportsCredentials;
            set => _policy.SupportsCredentials = value;
        }

        public Task<CorsPolicy> GetCorsPolicyAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            return Task.FromResult(_policy);
        }

        private static bool Fill(string text, System.Collections.Generic.IList<string> list)
        {
            if (string.IsNullOrEmpty(text))
            {
                return false;
            }
            if (text.Trim() == "*")
            {
                return true;
            }
            foreach (string item in text.Split(',').Select(s => s.Trim()).Where(s => s.Length > 0))
            {
                list.Add(item);
            }
            return false;
        }
    }

    /// <summary>
    /// Web API CORS: answers preflight requests (200 with Access-Control-* headers, 400 when the
    /// policy refuses) and adds the headers to allowed cross-origin responses.
    /// </summary>
    public class CorsMessageHandler : DelegatingHandler
    {
        private readonly ICorsPolicyProvider _policyProvider;
        private readonly ICorsEngine _engine = new CorsEngine();

        public CorsMessageHandler(ICorsPolicyProvider policyProvider)
        {
            _policyProvider = policyProvider;
        }

        protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            CorsRequestContext corsRequest = GetCorsRequestContext(request);
            CorsPolicy policy = corsRequest != null ? await _policyProvider.GetCorsPolicyAsync(request, cancellationToken) : null;
            if (policy == null)
            {
                return await base.SendAsync(request, cancellationToken);
            }

            CorsResult result = _engine.EvaluatePolicy(corsRequest, policy);
            if (corsRequest.IsPreflight)
            {
                HttpResponseMessage preflight = request.CreateResponse(result.IsValid ? HttpStatusCode.OK : HttpStatusCode.BadRequest);
                if (result.IsValid)
                {
                    AddHeaders(preflight, result);
                }
                return preflight;
            }

            HttpResponseMessage response = await base.SendAsync(request, cancellationToken);
            if (result.IsValid)
            {
                AddHeaders(response, result);
            }
            return response;
        }

        private static CorsRequestContext GetCorsRequestContext(HttpRequestMessage request)
        {
            if (!request.Headers.TryGetValues("Origin", out var origins))
            {
                return null;
            }

            var corsRequest = new CorsRequestContext
            {
                Origin = origins.FirstOrDefault(),
                HttpMethod = request.Method.Method,
                RequestUri = request.RequestUri,
                Host = request.Headers.Host,
            };
            if (request.Headers.TryGetValues("Access-Control-Request-Method", out var methods))
            {
                corsRequest.AccessControlRequestMethod = methods.FirstOrDefault();
            }
            if (request.Headers.TryGetValues("Access-Control-Request-Headers", out var headers))
            {
                foreach (string header in headers.SelectMany(h => h.Split(',')).Select(h => h.Trim()).Where(h => h.Length > 0))
                {
                    corsRequest.AccessControlRequestHeaders.Add(header);
                }
            }
            return corsRequest;
        }

        private static void AddHeaders(HttpResponseMessage response, CorsResult result)
        {
            foreach (var header in result.ToResponseHeaders())
            {
                response.Headers.Remove(header.Key);
                response.Headers.TryAddWithoutValidation(header.Key, header.Value);
            }
        }
    }
}

namespace System.Web.Http
{
    public static class CorsHttpConfigurationExtensions
    {
        /// <summary>
        /// Every Web API request goes through CORS with the given policy.
        /// </summary>
        public static void EnableCors(this HttpConfiguration httpConfiguration, ICorsPolicyProvider defaultPolicyProvider)
        {
            if (httpConfiguration == null)
            {
                throw new ArgumentNullException(nameof(httpConfiguration));
            }
            httpConfiguration.MessageHandlers.Add(new CorsMessageHandler(defaultPolicyProvider));
        }
    }
}
