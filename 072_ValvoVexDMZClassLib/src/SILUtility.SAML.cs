using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Web;

namespace ValvoVex.DMZ.ClassLib
{
    public partial class SILUtility
    {
        /// <summary>
        /// The XML signature and digest algorithms to sign SAML messages with for that certificate:
        /// SHA-1 ones for a certificate itself signed with SHA-1, else RSA-SHA256 and SHA-256 (also
        /// without a certificate).
        /// </summary>
        public static void SetXmlDigestSignatureAlgorithmsFromCert(X509Certificate2 cert, ref string signatureMethod, ref string digestMethod)
        {
            bool sha1 = cert != null && (cert.SignatureAlgorithm.FriendlyName ?? string.Empty).ToLowerInvariant().StartsWith("sha1");
            signatureMethod = sha1 ? "http://www.w3.org/2000/09/xmldsig#rsa-sha1" : "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256";
            digestMethod = sha1 ? "http://www.w3.org/2000/09/xmldsig#sha1" : "http://www.w3.org/2001/04/xmlenc#sha256";
        }

        /// <summary>True when the cookie collection holds a cookie of that name (without adding one, as the indexer of a response's cookies would).</summary>
        public bool CookiesContains(HttpCookieCollection cookies, string name) =>
            cookies != null && cookies.AllKeys.Contains(name);

        /// <summary>The value with only the allowed characters kept.</summary>
        public static string CustomClean(string allowed, string value) =>
            new string((value ?? string.Empty).Where(c => (allowed ?? string.Empty).IndexOf(c) >= 0).ToArray());

        /// <summary>Appends an element whose text is kept as character data.</summary>
        public static void MakeCDataTag(StringBuilder sb, string name, string value) => sb.Append(MakeCDataTag(name, value));

        /// <summary>Wraps what the builder holds in an element of that name.</summary>
        public static void WrapWithTag(StringBuilder sb, string name)
        {
            sb.Insert(0, "<" + name + ">");
            sb.Append("</" + name + ">");
        }
    }
}
