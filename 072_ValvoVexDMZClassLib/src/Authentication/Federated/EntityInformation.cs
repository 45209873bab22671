using System;
using System.Collections.Generic;
using System.Security.Cryptography.X509Certificates;
using System.Xml;

namespace ValvoVex.DMZ.ClassLib.Authentication.Federated
{
    /// <summary>A SAML party the organization knows (its service provider or an identity provider) with its certificates and endpoints.</summary>
    public abstract class EntityInformation
    {
        /// <summary>The row ID (fedidps.ID) as text.</summary>
        public string DatabaseID { get; set; } = string.Empty;

        public string Name { get; set; } = string.Empty;

        public string EntityID { get; set; } = string.Empty;

        public List<CertificateInformation> SigningCertificates { get; } = new List<CertificateInformation>();

        public List<CertificateInformation> EncryptionCertificates { get; } = new List<CertificateInformation>();

        /// <summary>The signing certificates, only those valid now when <paramref name="validOnly"/>.</summary>
        public List<CertificateInformation> getSigningCertificates(bool validOnly) =>
            SigningCertificates.FindAll(c => !validOnly || c.IsValidNow);

        public CertificateInformation getFirstSigningCertificate(bool validOnly) => getSigningCertificates(validOnly).Find(c => true);

        public CertificateInformation getFirstEncryptionCertificate(bool validOnly) =>
            EncryptionCertificates.Find(c => !validOnly || c.IsValidNow);

        /// <summary>The entity as &lt;IdP&gt; (or &lt;SP&gt;) with ID, Name and EntityID, for the sign-on page's chooser.</summary>
        public XmlElement ToXML(XmlDocument doc, bool reserved)
        {
            XmlElement e = doc.CreateElement(this is IdPInformation ? "IdP" : "SP");
            e.AppendChild(doc.CreateElement("ID")).InnerText = DatabaseID;
            e.AppendChild(doc.CreateElement("Name")).InnerText = Name;
            e.AppendChild(doc.CreateElement("EntityID")).InnerText = EntityID;
            return e;
        }
    }
}
