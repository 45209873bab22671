// Stand-in for the Microsoft.AspNet.Cors NuGet package (assembly System.Web.Cors), which no registry
// here serves. Only the members this project calls, written from those callers (067
// CorsConfiguration's policies; the OWIN and Web API CORS stand-ins that evaluate them).

using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace System.Web.Cors
{
    /// <summary>
    /// Which origins, methods and headers may make cross-origin requests, and whether with
    /// credentials.
    /// </summary>
    public class CorsPolicy
    {
        public bool AllowAnyHeader { get; set; }
        public bool AllowAnyMethod { get; set; }
        public bool AllowAnyOrigin { get; set; }
        public IList<string> ExposedHeaders { get; } = new List<string>();
        public IList<string> Headers { get; } = new List<string>();
        public IList<string> Methods { get; } = new List<string>();
        public IList<string> Origins { get; } = new List<string>();
        public long? PreflightMaxAge { get; set; }
        public bool SupportsCredentials { get; set; }
    }

    /// <summary>
    /// The CORS parts of a request: Origin, method, and for a preflight the requested method and
    /// headers.
    /// </summary>
    public class CorsRequestContext
    {
        public string Origin { get; set; }
        public string HttpMethod { get; set; }
        public string AccessControlRequestMethod { get; set; }
        public ISet<string> AccessControlRequestHeaders { get; } = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        public Uri RequestUri { get; set; }
        public string Host { get; set; }

        public bool IsPreflight =>
            Origin != null && AccessControlRequestMethod != null
            && string.Equals(HttpMethod, "OPTIONS", StringComparison.OrdinalIgnoreCase);
    }

    public class CorsResult
    {
        private static readonly string[] SimpleMethods = { "GET", "HEAD", "POST" };
        private static readonly string[] SimpleHeaders = { "Accept", "Accept-Language", "Content-Language" };

        public bool IsValid => ErrorMessages.Count == 0;
        public IList<string> ErrorMessages { get; } = new List<string>();
        public string AllowedOrigin { get; set; }
        public bool SupportsCredentials { get; set; }
        public IList<string> AllowedMethods { get; } = new List<string>();
        public IList<string> AllowedHeaders { get; } = new List<string>();
        public IList<string> AllowedExposedHeaders { get; } = new List<string>();
        public long? PreflightMaxAge { get; set; }

        /// <summary>
        /// The Access-Control-* response headers of this result; simple methods and headers are
        /// left out, as browsers allow them anyway.
        /// </summary>
        public IDictionary<string, string> ToResponseHeaders()
        {
            var headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            if (AllowedOrigin != null)
            {
                headers["Access-Control-Allow-Origin"] = AllowedOrigin;
            }
            if (SupportsCredentials)
            {
                headers["Access-Control-Allow-Credentials"] = "true";
            }
            var methods = AllowedMethods.Where(m => !SimpleMethods.Contains(m, StringComparer.OrdinalIgnoreCase)).ToList();
            if (methods.Count > 0)
            {
                headers["Access-Control-Allow-Methods"] = string.Join(",", methods);
            }
            var allowedHeaders = AllowedHeaders.Where(h => !SimpleHeaders.Contains(h, StringComparer.OrdinalIgnoreCase)).ToList();
            if (allowedHeaders.Count > 0)
            {
                headers["Access-Control-Allow-Headers"] = string.Join(",", allowedHeaders);
            }
            if (AllowedExposedHeaders.Count > 0)
            {
                headers["Access-Control-Expose-Headers"] = string.Join(",", AllowedExposedHeaders);
            }
            if (PreflightMaxAge.HasValue)
            {
                headers["Access-Control-Max-Age"] = PreflightMaxAge.Value.ToString(CultureInfo.InvariantCulture);
            }
            return headers;
        }
    }

    public interface ICorsEngine
    {
        CorsResult EvaluatePolicy(CorsRequestContext requestContext, CorsPolicy policy);
    }

    /// <summary>
    /// Checks a request against a policy: the origin always, and for a preflight the requested
    /// method and headers.
    /// </summary>
    public class CorsEngine : ICorsEngine
    {
        public CorsResult EvaluatePolicy(CorsRequestContext requestContext, CorsPolicy policy)
        {
            if (requestContext == null)
            {
                throw new ArgumentNullException(nameof(requestContext));
            }
            if (policy == null)
            {
                throw new ArgumentNullException(nameof(policy));
            }

            var result = new CorsResult();
            string origin = requestContext.Origin;
            if (policy.AllowAnyOrigin)
            {
                result.AllowedOrigin = policy.SupportsCredentials ? origin : "*";
            }
            else if (policy.Origins.Contains(origin, StringComparer.OrdinalIgnoreCase))
            {
                result.AllowedOrigin = origin;
            }
            else
            {
                result.ErrorMessages.Add("The origin '" + origin + "' is not allowed.");
                return result;
            }

            result.SupportsCredentials = policy.SupportsCredentials;

            if (requestContext.IsPreflight)
            {
                string method = requestContext.AccessControlRequestMethod;
                if (!policy.AllowAnyMethod && !policy.Methods.Contains(method, StringComparer.OrdinalIgnoreCase))
                {
                    result.ErrorMessages.Add("The method '" + method + "' is not allowed.");
                    return result;
                }
                result.AllowedMethods.Add(method);

                if (!policy.AllowAnyHeader)
                {
                    var notAllowed = requestContext.AccessControlRequestHeaders.Where(h => !policy.Headers.Contains(h, StringComparer.OrdinalIgnoreCase)).ToList();
                    if (notAllowed.Count > 0)
                    {
                        result.ErrorMessages.Add("The headers '" + string.Join(",", notAllowed) + "' are not allowed.");
                        return result;
                    }
                }
                foreach (string header in requestContext.AccessControlRequestHeaders)
                {
                    result.AllowedHeaders.Add(header);
                }
                result.PreflightMaxAge = policy.PreflightMaxAge;
            }
            else
            {
                foreach (string header in policy.ExposedHeaders)
                {
                    result.AllowedExposedHeaders.Add(header);
                }
            }
            return result;
        }
    }
}
