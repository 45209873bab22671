using System;
using System.Security.Cryptography.X509Certificates;

namespace ValvoVex.DMZ.ClassLib.Authentication.Federated
{
    /// <summary>A certificate of a SAML party (fedidpcerts.CertData: base64 or PEM of the certificate).</summary>
    public class CertificateInformation
    {
        public CertificateInformation(X509Certificate2 cert) { Cert = cert; }

        public X509Certificate2 Cert { get; }

        public bool IsValidNow => Cert != null && Cert.NotBefore <= DateTime.Now && DateTime.Now <= Cert.NotAfter;

        /// <summary>The certificate of stored text, or null when the text holds none.</summary>
        public static CertificateInformation FromText(string data)
        {
            string b64 = (data ?? string.Empty).Replace("-----BEGIN CERTIFICATE-----", "").Replace("-----END CERTIFICATE-----", "").Trim();
            try { return b64.Length == 0 ? null : new CertificateInformation(new X509Certificate2(Convert.FromBase64String(b64))); }
            catch (Exception ex) when (ex is FormatException || ex is System.Security.Cryptography.CryptographicException) { return null; }
        }
    }
}
