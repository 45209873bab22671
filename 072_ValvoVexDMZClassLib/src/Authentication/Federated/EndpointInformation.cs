using System;

namespace ValvoVex.DMZ.ClassLib.Authentication.Federated
{
    /// <summary>An endpoint of an identity provider (fedidpendpoints): its URL and SAML binding.</summary>
    public class EndpointInformation
    {
        /// <summary>The bindings the handlers send with (1 HTTP-POST, 2 HTTP-Redirect).</summary>
        public enum SamlMessageBinding
        {
            Unknown = 0,
            HTTPPOST = 1,
            HTTPREDIRECT = 2
        }

        public Uri EndPoint { get; set; }

        public int Binding { get; set; }

        public bool Enabled { get; set; } = true;

        /// <summary>The binding of its SAML binding URN (…:bindings:HTTP-POST / HTTP-Redirect).</summary>
        public static int BindingOf(string urn)
        {
            urn = urn ?? string.Empty;
            if (urn.EndsWith("HTTP-POST", StringComparison.OrdinalIgnoreCase)) return (int)SamlMessageBinding.HTTPPOST;
            if (urn.EndsWith("HTTP-Redirect", StringComparison.OrdinalIgnoreCase)) return (int)SamlMessageBinding.HTTPREDIRECT;
            return (int)SamlMessageBinding.Unknown;
        }
    }
}
