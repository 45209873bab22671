using System;
using System.Globalization;
using System.Security.Cryptography.X509Certificates;
using System.Web;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// The client certificate of a request (certtouser.aspx): the one the browser gave over TLS.
    /// No gateway hands client certificates on to this site, so a gateway certificate is never present.
    /// </summary>
    public class SILClientCert
    {
        private readonly byte[] m_certificate;

        public SILClientCert(HttpRequest request)
        {
            HttpClientCertificate cert = request?.ClientCertificate;
            if (cert != null && cert.IsPresent && cert.Certificate != null && cert.Certificate.Length > 0)
                m_certificate = cert.Certificate;
        }

        public bool IsClientCertificatePresent => m_certificate != null;

        public bool IsGateWayCertificatePresent => false;

        public bool IsPresent => IsClientCertificatePresent || IsGateWayCertificatePresent;

        /// <summary>The certificate, or null when the request has none.</summary>
        public X509Certificate2 GetX509Certificate2() => m_certificate == null ? null : new X509Certificate2(m_certificate);
    }

    /// <summary>Kinds of credentials in certinfo.CertType (web client certificates, trusted issuers, FTP client certificates, SSH keys).</summary>
    public static class CertType
    {
        public const int WebClientCert = 1;
        public const int TrustedIssuer = 2;
        public const int FTPClientCert = 3;
        public const int SSHKey = 4;
    }

    /// <summary>What certinfo.CertData holds (certinfo.DataType): the certificate, its thumbprint or a common name.</summary>
    public static class CertDataType
    {
        public const int Certificate = 0;
        public const int CertThumbprint = 1;
        public const int CertCN = 2;
    }

    /// <summary>Levels of the certificate page's log lines, on the 10..60 scale of SILDebug.Log.</summary>
    public enum DebugLevel
    {
        DEBUGERROR = 20,
        DEBUGINFO = 50,
        DEBUGFINE = 60,
    }

    /// <summary>Failures of a directory or database lookup (certtouser.aspx).</summary>
    public enum ConnectorError
    {
        DBReadError = 4002,
    }

    /// <summary>Kinds of authentication sources (authsources.SourceType), as 058 SyncLDAP reads LDAP ones.</summary>
    public enum AuthenticationType
    {
        Internal = 0,
        RADIUS = 1,
        LDAP = 2,
    }

    /// <summary>How an LDAP source signs users on (authsources.LDAPAuthType): by binding as them, or looked up by an administrator.</summary>
    public enum LDAPAuthType
    {
        Standard = 0,
        LookupAuth = 1,
    }

    /// <summary>Where single sign-on by client certificate takes the login name from (institutions.HTTPSingleSignOnField).</summary>
    public enum HTTPSingleSignOnField
    {
        UseCN = 0,
        UseLDAPField = 1,
        UseLDAPField2 = 2,
    }

    public partial class SILUtility
    {
        /// <summary>The client certificate of the request.</summary>
        public static SILClientCert MakeCertWrapperFromRequest(HttpRequest request) => new SILClientCert(request);

        /// <summary>The list with the item appended, the delimiter between them when the list is not empty.</summary>
        public static string DelimitAppend(string list, string item, string delimiter)
        {
            return string.IsNullOrEmpty(list) ? item ?? string.Empty : list + delimiter + item;
        }

        /// <summary>The expiry of a long-lived cookie: now plus the given days.</summary>
        public DateTime MakeCookieExpireDate(int days) => DateTime.Now.AddDays(days);

        /// <summary>The subject alternative names of the certificate as the system writes them ("" when it has none).</summary>
        public string ExtractSubjectAlternativeNameFromCert(X509Certificate2 cert)
        {
            foreach (X509Extension ext in cert?.Extensions ?? new X509ExtensionCollection())
                if (ext.Oid?.Value == "2.5.29.17")
                    return ext.Format(false);
            return string.Empty;
        }
    }

    public partial class SILGlobals
    {
        /// <summary>Days a long-lived cookie (organization, language, first page) lasts: registry LongTermCookieDuration, 365 when unset.</summary>
        public int LongTermCookieDuration => Core.RegUtility.GetSILRegIntValue("LongTermCookieDuration", 365);

        /// <summary>
        /// How certtouser.aspx found the user of the client certificate: kept with the arguments it saves for the
        /// sign-on that follows, which then needs no password (only a sign-on redirected from there carries it).
        /// </summary>
        public string FromCertToUser { get; set; } = string.Empty;

        /// <summary>Keeps the arguments for the page the request is sent on to; <paramref name="onlyIfAllowed"/> is kept for the callers' form.</summary>
        public void SaveArgumentsToSessionForRedirect(bool onlyIfAllowed) => SaveArgumentsToSessionForRedirect();
    }

    public partial class SILCurrentUser
    {
        /// <summary>Whether the address is a trusted host of the organization (hostpermits of the trusted-host list, PermitID 3, rule allow).</summary>
        public bool IsIPTrusted(int instId, string ipAddress)
        {
            System.Data.DataTable t = Query("SELECT Host, Rule FROM hostpermits WHERE InstID=@i AND PermitID=3 ORDER BY Priority", Parms("@i", instId));
            foreach (System.Data.DataRow r in t?.Rows ?? (System.Collections.ICollection)new object[0])
                if (m_globs.objUtility.isIPincluded(ipAddress, SILDBWrap.MakeNonNull(r["Host"])))
                    return SILDBWrap.MakeNonNull(r["Rule"]) != "0";
            return false;
        }
    }
}
