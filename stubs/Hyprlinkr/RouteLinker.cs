// Stand-in for the Hyprlinkr NuGet package (namespace Ploeh.Hyprlinkr), which no registry here
// serves. Only the members this project calls, written from those callers (067
// HyprlinkrApiLinkBuilder: new RouteLinker(request, query).GetUri(expression);
// ExpandObjectsRouteValuesQuery overriding ScalarRouteValuesQuery.GetParameterValues).

using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Net.Http;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using System.Web.Http;
using System.Web.Http.Routing;

namespace Ploeh.Hyprlinkr
{
    public interface IRouteValuesQuery
    {
        IDictionary<string, object> GetRouteValues(MethodCallExpression methodCallExpression);
    }

    /// <summary>
    /// Route values from the arguments of a controller method call: each parameter's name with
    /// the argument's value.
    /// </summary>
    public class ScalarRouteValuesQuery : IRouteValuesQuery
    {
        public IDictionary<string, object> GetRouteValues(MethodCallExpression methodCallExpression)
        {
            if (methodCallExpression == null)
            {
                throw new ArgumentNullException(nameof(methodCallExpression));
            }

            var values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            foreach (ParameterInfo parameter in methodCallExpression.Method.GetParameters())
            {
                foreach (var value in GetParameterValues(methodCallExpression, parameter))
                {
                    values[value.Key] = value.Value;
                }
            }
            return values;
        }

        public virtual IDictionary<string, object> GetParameterValues(MethodCallExpression methodCallExpression, ParameterInfo parameterInfo)
        {
            object value = Expression.Lambda(methodCallExpression.Arguments[parameterInfo.Position]).Compile().DynamicInvoke();
            return new Dictionary<string, object> { { parameterInfo.Name, value } };
        }
    }

    /// <summary>
    /// Links to controller actions: the action's [RoutePrefix]/[Route] template filled with the
    /// call's argument values (and the current request's route values for the rest, such as the
    /// API version); values the template does not use go into the query string.
    /// </summary>
    public class RouteLinker
    {
        private static readonly Regex Parameter = new Regex(@"\{(?<star>\*)?(?<name>[^}:=?]+)(?<rest>[^}]*)\}", RegexOptions.Compiled);

        private readonly HttpRequestMessage _request;
        private readonly IRouteValuesQuery _valuesQuery;

        public RouteLinker(HttpRequestMessage request)
            : this(request, new ScalarRouteValuesQuery())
        {
        }

        public RouteLinker(HttpRequestMessage request, IRouteValuesQuery valuesQuery)
        {
            _request = request ?? throw new ArgumentNullException(nameof(request));
            _valuesQuery = valuesQuery ?? throw new ArgumentNullException(nameof(valuesQuery));
        }

        public Uri GetUri<T>(Expression<Action<T>> method)
        {
            return GetUri(method?.Body as MethodCallExpression);
        }

        public Uri GetUri<T, TResult>(Expression<Func<T, TResult>> method)
        {
            return GetUri(method?.Body as MethodCallExpression);
        }

        private Uri GetUri(MethodCallExpression call)
        {
            if (call == null)
            {
                throw new ArgumentException("The expression must be a method call on a controller.");
            }

            MethodInfo action = call.Method;
            var route = action.GetCustomAttributes<RouteAttribute>(true).FirstOrDefault();
            if (route == null)
            {
                throw new InvalidOperationException(action.DeclaringType + "." + action.Name + " has no [Route] to link to.");
            }
            string prefix = action.DeclaringType.GetCustomAttributes<RoutePrefixAttribute>(true).FirstOrDefault()?.Prefix;
            string template = route.Template ?? string.Empty;
            if (template.StartsWith("~/"))
            {
                template = template.Substring(2);
            }
            else if (!string.IsNullOrEmpty(prefix))
            {
                template = template.Length == 0 ? prefix : prefix.TrimEnd('/') + "/" + template;
            }

            var values = new Dictionary<string, object>(_valuesQuery.GetRouteValues(call), StringComparer.OrdinalIgnoreCase);
            IDictionary<string, object> ambient = _request.GetRouteData()?.Values;

            var used = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            string path = Parameter.Replace(template, match =>
            {
                string name = match.Groups["name"].Value;
                used.Add(name);
                object value;
                if (!values.TryGetValue(name, out value) || value == null)
                {
                    if (ambient == null || !ambient.TryGetValue(name, out value))
                    {
                        value = null;
                    }
                }
                return value == null ? string.Empty : Uri.EscapeDataString(Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture));
            });
            path = Regex.Replace(path, "/{2,}", "/").TrimEnd('/');

            var query = new StringBuilder();
            foreach (var value in values.Where(v => v.Value != null && !used.Contains(v.Key)))
            {
                query.Append(query.Length == 0 ? "?" : "&")
                    .Append(Uri.EscapeDataString(value.Key)).Append('=')
                    .Append(Uri.EscapeDataString(Convert.ToString(value.Value, System.Globalization.CultureInfo.InvariantCulture)));
            }

            string root = _request.GetRequestContext()?.VirtualPathRoot ?? "/";
            var baseUri = new Uri(_request.RequestUri.GetLeftPart(UriPartial.Authority) + "/" + root.Trim('/') + (root.Trim('/').Length > 0 ? "/" : string.Empty));
            return new Uri(baseUri, path + query);
        }
    }
}
