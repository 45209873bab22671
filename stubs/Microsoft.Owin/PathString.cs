using System;

namespace Microsoft.Owin
{
    /// <summary>
    /// A request path or path base: empty or starting with "/"; compared ignoring case.
    /// </summary>
    public struct PathString : IEquatable<PathString>
    {
        public static readonly PathString Empty = new PathString(string.Empty);

        private readonly string _value;

        public PathString(string value)
        {
            if (!string.IsNullOrEmpty(value) && value[0] != '/')
            {
                throw new ArgumentException("The path must start with '/'.", nameof(value));
            }
            _value = value;
        }

        public string Value => _value;

        public bool HasValue => !string.IsNullOrEmpty(_value);

        /// <summary>
        /// True when this path is other or goes on below it: "/api" and "/api/x" start with
        /// "/api", "/apidocs" does not.
        /// </summary>
        public bool StartsWithSegments(PathString other)
        {
            return StartsWithSegments(other, out _);
        }

        public bool StartsWithSegments(PathString other, out PathString remaining)
        {
            string value1 = Value ?? string.Empty;
            string value2 = other.Value ?? string.Empty;
            if (value1.StartsWith(value2, StringComparison.OrdinalIgnoreCase)
                && (value1.Length == value2.Length || value1[value2.Length] == '/'))
            {
                remaining = new PathString(value1.Substring(value2.Length));
                return true;
            }
            remaining = Empty;
            return false;
        }

        public PathString Add(PathString other)
        {
            return new PathString((Value ?? string.Empty) + other.Value);
        }

        public bool Equals(PathString other)
        {
            return string.Equals(Value ?? string.Empty, other.Value ?? string.Empty, StringComparison.OrdinalIgnoreCase);
        }

        public override bool Equals(object obj)
        {
            return obj is PathString other && Equals(other);
        }

        public override int GetHashCode()
        {
            return StringComparer.OrdinalIgnoreCase.GetHashCode(Value ?? string.Empty);
        }

        public static bool operator ==(PathString left, PathString right) => left.Equals(right);

        public static bool operator !=(PathString left, PathString right) => !left.Equals(right);

        public static PathString operator +(PathString left, PathString right) => left.Add(right);

        public override string ToString()
        {
            return Value ?? string.Empty;
        }
    }

    /// <summary>
    /// The query part of a request, without its leading "?"; ToString puts the "?" back.
    /// </summary>
    public struct QueryString
    {
        private readonly string _value;

        public QueryString(string value)
        {
            _value = value;
        }

        public string Value => _value;

        public bool HasValue => !string.IsNullOrEmpty(_value);

        public override string ToString()
        {
            return HasValue ? "?" + _value : string.Empty;
        }
    }

    /// <summary>
    /// The Host header value (name and optional port).
    /// </summary>
    public struct HostString
    {
        private readonly string _value;

        public HostString(string value)
        {
            _value = value;
        }

        public string Value => _value;

        public override string ToString()
        {
            return _value ?? string.Empty;
        }
    }
}
