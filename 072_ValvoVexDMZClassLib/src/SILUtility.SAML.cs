using System.Security.Cryptography.X509Certificates;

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
    }
}
