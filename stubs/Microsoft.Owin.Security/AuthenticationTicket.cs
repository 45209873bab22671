// Stand-in for the Microsoft.Owin.Security NuGet package, which no registry here serves. Only the
// members this project calls, written from those callers (067 Startup, auth provider, token
// storage and converter interfaces; the OAuth stand-in beside it).

using System;
using System.Security.Claims;
using Microsoft.Owin.Security.DataProtection;

namespace Microsoft.Owin.Security
{
    /// <summary>
    /// An identity with the properties (issue/expiry times, refresh flag, extra values) it was
    /// issued with.
    /// </summary>
    public class AuthenticationTicket
    {
        public AuthenticationTicket(ClaimsIdentity identity, AuthenticationProperties properties)
        {
            Identity = identity;
            Properties = properties ?? new AuthenticationProperties();
        }

        public ClaimsIdentity Identity { get; }

        public AuthenticationProperties Properties { get; }
    }

    public interface ISecureDataFormat<TData>
    {
        string Protect(TData data);

        TData Unprotect(string protectedText);
    }

    public enum AuthenticationMode
    {
        Active,
        Passive,
    }

    public abstract class AuthenticationOptions
    {
        protected AuthenticationOptions(string authenticationType)
        {
            AuthenticationType = authenticationType;
            AuthenticationMode = AuthenticationMode.Active;
        }

        public string AuthenticationType { get; set; }

        public AuthenticationMode AuthenticationMode { get; set; }
    }

    /// <summary>
    /// Serializes, protects and text-encodes data: Protect gives url-safe base64 text; Unprotect
    /// gives default(TData) for text that does not decode, unprotect or deserialize.
    /// </summary>
    public class SecureDataFormat<TData> : ISecureDataFormat<TData>
    {
        private readonly DataHandler.Serializer.IDataSerializer<TData> _serializer;
        private readonly IDataProtector _protector;

        public SecureDataFormat(DataHandler.Serializer.IDataSerializer<TData> serializer, IDataProtector protector)
        {
            _serializer = serializer;
            _protector = protector;
        }

        public string Protect(TData data)
        {
            byte[] userData = _serializer.Serialize(data);
            byte[] protectedData = _protector.Protect(userData);
            return Base64UrlEncode(protectedData);
        }

        public TData Unprotect(string protectedText)
        {
            try
            {
                if (string.IsNullOrEmpty(protectedText))
                {
                    return default(TData);
                }
                byte[] protectedData = Base64UrlDecode(protectedText);
                if (protectedData == null)
                {
                    return default(TData);
                }
                byte[] userData = _protector.Unprotect(protectedData);
                if (userData == null)
                {
                    return default(TData);
                }
                return _serializer.Deserialize(userData);
            }
            catch (Exception)
            {
                return default(TData);
            }
        }

        private static string Base64UrlEncode(byte[] data)
        {
            return Convert.ToBase64String(data).TrimEnd('=').Replace('+', '-').Replace('/', '_');
        }

        private static byte[] Base64UrlDecode(string text)
        {
            string base64 = text.Replace('-', '+').Replace('_', '/');
            switch (base64.Length % 4)
            {
                case 2:
                    base64 += "==";
                    break;
                case 3:
                    base64 += "=";
                    break;
                case 1:
                    return null;
            }
            return Convert.FromBase64String(base64);
        }
    }
}

namespace Microsoft.Owin.Security.DataProtection
{
    public interface IDataProtector
    {
        byte[] Protect(byte[] userData);

        byte[] Unprotect(byte[] protectedData);
    }
}
