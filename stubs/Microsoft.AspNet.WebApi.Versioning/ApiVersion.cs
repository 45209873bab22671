// Stand-in for the Microsoft.AspNet.WebApi.Versioning NuGet package (and its ApiExplorer companion),
// which no registry here serves. Only the members this project calls, written from those callers
// (067 controllers' [ApiVersion]/[MapToApiVersion], Startup's "apiVersion" route constraint,
// SwaggerConfiguration's AddVersionedApiExplorer/GetGroupName).

using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Web.Http.Controllers;

namespace Microsoft.Web.Http
{
    /// <summary>
    /// An API version: major[.minor] with an optional -status, e.g. "1", "1.0", "2.1-beta".
    /// </summary>
    public sealed class ApiVersion : IEquatable<ApiVersion>, IComparable<ApiVersion>
    {
        public static ApiVersion Default { get; } = new ApiVersion(1, 0);

        public ApiVersion(int majorVersion, int minorVersion)
            : this(majorVersion, minorVersion, null)
        {
        }

        public ApiVersion(int majorVersion, int minorVersion, string status)
        {
            if (majorVersion < 0 || minorVersion < 0)
            {
                throw new ArgumentOutOfRangeException(nameof(majorVersion));
            }
            MajorVersion = majorVersion;
            MinorVersion = minorVersion;
            Status = string.IsNullOrEmpty(status) ? null : status;
        }

        public int? MajorVersion { get; }

        public int? MinorVersion { get; }

        public string Status { get; }

        public static ApiVersion Parse(string text)
        {
            if (!TryParse(text, out ApiVersion version))
            {
                throw new FormatException("'" + text + "' is not a valid API version.");
            }
            return version;
        }

        public static bool TryParse(string text, out ApiVersion version)
        {
            version = null;
            if (string.IsNullOrWhiteSpace(text))
            {
                return false;
            }

            string status = null;
            int dash = text.IndexOf('-');
            if (dash >= 0)
            {
                status = text.Substring(dash + 1);
                text = text.Substring(0, dash);
                if (status.Length == 0 || !status.All(char.IsLetterOrDigit))
                {
                    return false;
                }
            }

            string[] parts = text.Split('.');
            if (parts.Length > 2
                || !int.TryParse(parts[0], NumberStyles.None, CultureInfo.InvariantCulture, out int major))
            {
                return false;
            }
            int minor = 0;
            if (parts.Length == 2 && !int.TryParse(parts[1], NumberStyles.None, CultureInfo.InvariantCulture, out minor))
            {
                return false;
            }

            version = new ApiVersion(major, minor, status);
            return true;
        }

        /// <summary>
        /// "V": major, and ".minor" only when minor is not 0 (1.0 gives "1"); otherwise
        /// major.minor[-status].
        /// </summary>
        public string ToString(string format)
        {
            if (format == "V")
            {
                return MinorVersion > 0 ? MajorVersion + "." + MinorVersion : MajorVersion.ToString();
            }
            return ToString();
        }

        public override string ToString()
        {
            string text = MajorVersion + "." + MinorVersion;
            return Status == null ? text : text + "-" + Status;
        }

        public bool Equals(ApiVersion other)
        {
            return other != null && MajorVersion == other.MajorVersion && MinorVersion == other.MinorVersion
                && string.Equals(Status, other.Status, StringComparison.OrdinalIgnoreCase);
        }

        public override bool Equals(object obj)
        {
            return Equals(obj as ApiVersion);
        }

        public override int GetHashCode()
        {
            return ToString().ToUpperInvariant().GetHashCode();
        }

        public int CompareTo(ApiVersion other)
        {
            if (other == null)
            {
                return 1;
            }
            int result = Nullable.Compare(MajorVersion, other.MajorVersion);
            if (result == 0)
            {
                result = Nullable.Compare(MinorVersion, other.MinorVersion);
            }
            if (result == 0)
            {
                result = Status == null ? (other.Status == null ? 0 : 1) : (other.Status == null ? -1 : string.Compare(Status, other.Status, StringComparison.OrdinalIgnoreCase));
            }
            return result;
        }

        public static bool operator ==(ApiVersion left, ApiVersion right) => ReferenceEquals(left, right) || (left?.Equals(right) ?? false);

        public static bool operator !=(ApiVersion left, ApiVersion right) => !(left == right);

        /// <summary>
        /// The versions an action answers: its [MapToApiVersion] versions, else its controller's
        /// [ApiVersion] versions, else the default 1.0.
        /// </summary>
        internal static IReadOnlyList<ApiVersion> Of(HttpActionDescriptor action)
        {
            var mapped = action.GetCustomAttributes<MapToApiVersionAttribute>(true).Select(a => a.Version).ToList();
            if (mapped.Count > 0)
            {
                return mapped;
            }
            var declared = action.ControllerDescriptor.GetCustomAttributes<ApiVersionAttribute>(true).Select(a => a.Version).ToList();
            return declared.Count > 0 ? declared : new List<ApiVersion> { Default };
        }
    }

    /// <summary>
    /// Declares an API version a controller answers.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Method, AllowMultiple = true, Inherited = false)]
    public class ApiVersionAttribute : Attribute
    {
        public ApiVersionAttribute(string version)
        {
            Version = ApiVersion.Parse(version);
        }

        public ApiVersion Version { get; }
    }

    /// <summary>
    /// Narrows an action to some of its controller's API versions.
    /// </summary>
    [AttributeUsage(AttributeTargets.Method, AllowMultiple = true, Inherited = false)]
    public sealed class MapToApiVersionAttribute : ApiVersionAttribute
    {
        public MapToApiVersionAttribute(string version)
            : base(version)
        {
        }
    }
}
