using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Web.Http;
using System.Web.Http.Description;
using Microsoft.Web.Http.Description;

namespace Microsoft.Web.Http.Description
{
    public class ApiExplorerOptions
    {
        /// <summary>
        /// Format of a group's name from its API version (see ApiVersion.ToString(string)).
        /// </summary>
        public string GroupNameFormat { get; set; }

        /// <summary>
        /// Puts the version into documented paths in place of the version route parameter.
        /// </summary>
        public bool SubstituteApiVersionInUrl { get; set; }

        public string SubstitutionFormat { get; set; } = "V";
    }

    /// <summary>
    /// An API description in one version's group.
    /// </summary>
    public class VersionedApiDescription : ApiDescription
    {
        public string GroupName { get; set; }

        public ApiVersion ApiVersion { get; set; }
    }

    public class ApiDescriptionGroup
    {
        public ApiDescriptionGroup(ApiVersion apiVersion, string name)
        {
            ApiVersion = apiVersion;
            Name = name;
        }

        public ApiVersion ApiVersion { get; }

        public string Name { get; }

        public Collection<VersionedApiDescription> ApiDescriptions { get; } = new Collection<VersionedApiDescription>();
    }

    /// <summary>
    /// Web API's own descriptions, copied into one group per API version that their actions
    /// answer.
    /// </summary>
    public class VersionedApiExplorer : IApiExplorer
    {
        private readonly IApiExplorer _inner;
        private readonly ApiExplorerOptions _options;
        private readonly Lazy<Collection<ApiDescriptionGroup>> _groups;

        public VersionedApiExplorer(IApiExplorer inner, ApiExplorerOptions options)
        {
            _inner = inner;
            _options = options;
            _groups = new Lazy<Collection<ApiDescriptionGroup>>(BuildGroups);
        }

        public Collection<ApiDescriptionGroup> ApiDescriptions => _groups.Value;

        Collection<ApiDescription> IApiExplorer.ApiDescriptions
            => new Collection<ApiDescription>(_groups.Value.SelectMany(g => g.ApiDescriptions).Cast<ApiDescription>().ToList());

        private Collection<ApiDescriptionGroup> BuildGroups()
        {
            var groups = new Dictionary<ApiVersion, ApiDescriptionGroup>();
            foreach (ApiDescription description in _inner.ApiDescriptions)
            {
                foreach (ApiVersion version in ApiVersion.Of(description.ActionDescriptor))
                {
                    if (!groups.TryGetValue(version, out ApiDescriptionGroup group))
                    {
                        group = new ApiDescriptionGroup(version, version.ToString(_options.GroupNameFormat));
                        groups.Add(version, group);
                    }
                    group.ApiDescriptions.Add(Copy(description, version, group.Name));
                }
            }
            return new Collection<ApiDescriptionGroup>(groups.Values.OrderBy(g => g.ApiVersion).ToList());
        }

        private VersionedApiDescription Copy(ApiDescription description, ApiVersion version, string groupName)
        {
            var copy = new VersionedApiDescription
            {
                HttpMethod = description.HttpMethod,
                RelativePath = description.RelativePath,
                ActionDescriptor = description.ActionDescriptor,
                Route = description.Route,
                Documentation = description.Documentation,
                GroupName = groupName,
                ApiVersion = version,
            };
            foreach (ApiParameterDescription parameter in description.ParameterDescriptions)
            {
                copy.ParameterDescriptions.Add(parameter);
            }
            copy.ResponseDescription.DeclaredType = description.ResponseDescription.DeclaredType;
            copy.ResponseDescription.ResponseType = description.ResponseDescription.ResponseType;
            copy.ResponseDescription.Documentation = description.ResponseDescription.Documentation;
            foreach (var formatter in description.SupportedRequestBodyFormatters)
            {
                copy.SupportedRequestBodyFormatters.Add(formatter);
            }
            foreach (var formatter in description.SupportedResponseFormatters)
            {
                copy.SupportedResponseFormatters.Add(formatter);
            }

            if (_options.SubstituteApiVersionInUrl)
            {
                foreach (ApiParameterDescription parameter in copy.ParameterDescriptions.ToList())
                {
                    string token = VersionToken(copy.RelativePath, parameter.Name);
                    if (token != null)
                    {
                        copy.RelativePath = copy.RelativePath.Replace(token, version.ToString(_options.SubstitutionFormat));
                        copy.ParameterDescriptions.Remove(parameter);
                    }
                }
            }
            return copy;
        }

        private static string VersionToken(string path, string name)
        {
            string plain = "{" + name + "}";
            string constrained = "{" + name + ":apiVersion}";
            if (path.IndexOf(constrained, StringComparison.OrdinalIgnoreCase) >= 0)
            {
                return constrained;
            }
            return string.Equals(name, "version", StringComparison.OrdinalIgnoreCase) || string.Equals(name, "apiVersion", StringComparison.OrdinalIgnoreCase)
                ? (path.IndexOf(plain, StringComparison.OrdinalIgnoreCase) >= 0 ? plain : null)
                : null;
        }
    }

    public static class ApiDescriptionExtensions
    {
        public static string GetGroupName(this ApiDescription apiDescription)
        {
            return (apiDescription as VersionedApiDescription)?.GroupName;
        }
    }
}

namespace System.Web.Http
{
    public static class HttpConfigurationExtensions
    {
        /// <summary>
        /// Replaces the configuration's API explorer with one that groups by API version.
        /// </summary>
        public static VersionedApiExplorer AddVersionedApiExplorer(this HttpConfiguration configuration, Action<ApiExplorerOptions> setupAction)
        {
            var options = new ApiExplorerOptions();
            setupAction?.Invoke(options);
            var explorer = new VersionedApiExplorer(configuration.Services.GetApiExplorer(), options);
            configuration.Services.Replace(typeof(IApiExplorer), explorer);
            return explorer;
        }
    }
}
