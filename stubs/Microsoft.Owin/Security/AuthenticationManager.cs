using System;
using System.Collections.Generic;
using System.Globalization;
using System.Security.Claims;

namespace Microsoft.Owin.Security
{
    public interface IAuthenticationManager
    {
        ClaimsPrincipal User { get; set; }
    }

    /// <summary>
    /// The signed-in user of a request, kept in the environment as server.User.
    /// </summary>
    internal class AuthenticationManager : IAuthenticationManager
    {
        private readonly IOwinContext _context;

        public AuthenticationManager(IOwinContext context)
        {
            _context = context;
        }

        public ClaimsPrincipal User
        {
            get => _context.Request.User as ClaimsPrincipal;
            set => _context.Request.User = value;
        }
    }

    /// <summary>
    /// Name/value state kept with an authentication ticket; the issue and expiry times and the
    /// refresh flag are entries of the same dictionary.
    /// </summary>
    public class AuthenticationProperties
    {
        private const string IssuedUtcKey = ".issued";
        private const string ExpiresUtcKey = ".expires";
        private const string RefreshKey = ".refresh";
        private const string UtcDateTimeFormat = "r";

        public AuthenticationProperties()
            : this(null)
        {
        }

        public AuthenticationProperties(IDictionary<string, string> dictionary)
        {
            Dictionary = dictionary ?? new Dictionary<string, string>(StringComparer.Ordinal);
        }

        public IDictionary<string, string> Dictionary { get; }

        public DateTimeOffset? IssuedUtc
        {
            get => GetDate(IssuedUtcKey);
            set => SetDate(IssuedUtcKey, value);
        }

        public DateTimeOffset? ExpiresUtc
        {
            get => GetDate(ExpiresUtcKey);
            set => SetDate(ExpiresUtcKey, value);
        }

        public bool? AllowRefresh
        {
            get => Dictionary.TryGetValue(RefreshKey, out string value) && bool.TryParse(value, out bool allow) ? allow : (bool?)null;
            set
            {
                if (value.HasValue)
                {
                    Dictionary[RefreshKey] = value.Value.ToString();
                }
                else
                {
                    Dictionary.Remove(RefreshKey);
                }
            }
        }

        private DateTimeOffset? GetDate(string key)
        {
            if (Dictionary.TryGetValue(key, out string text)
                && DateTimeOffset.TryParseExact(text, UtcDateTimeFormat, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out DateTimeOffset value))
            {
                return value;
            }
            return null;
        }

        private void SetDate(string key, DateTimeOffset? value)
        {
            if (value.HasValue)
            {
                Dictionary[key] = value.Value.ToString(UtcDateTimeFormat, CultureInfo.InvariantCulture);
            }
            else
            {
                Dictionary.Remove(key);
            }
        }
    }
}
