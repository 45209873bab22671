using System;
using System.Data;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace ValvoVex.DMZ.ClassLib
{
    public partial class SILOrgEngine
    {
        /// <summary>
        /// A certificate of the current organization (certinfo row, its data base64 DER or PEM) for
        /// DownloadCert.aspx; <paramref name="certType"/> gets its type (10 SAML signing, 11 SAML
        /// encryption ...). Null with the engine error when there is none.
        /// </summary>
        public X509Certificate2 InstGetEntireCert(string certId, ref int certType)
        {
            Engine.ClearError();
            DataRow r = Row("SELECT CertType, CertData FROM certinfo WHERE ID=@id AND InstID=@i", P("@id", certId ?? string.Empty, "@i", User.InstID));
            if (r == null)
            {
                if (Engine.ErrorCode == 0)
                    Fail(2850, "Certificate " + certId + " was not found");
                return null;
            }
            certType = I(r, "CertType");
            string data = S(r, "CertData").Replace("-----BEGIN CERTIFICATE-----", string.Empty).Replace("-----END CERTIFICATE-----", string.Empty).Trim();
            try
            {
                return new X509Certificate2(Convert.FromBase64String(data));
            }
            catch (Exception ex) when (ex is FormatException || ex is CryptographicException)
            {
                Fail(2850, "Certificate " + certId + " cannot be read: " + ex.Message);
                return null;
            }
        }
    }
}
