// Stand-in for the ComponentSpace SAML2 library (not served by any registry here): the members the
// 068 SAML sign-on/logout handlers call. It builds and parses the SAML 2.0 XML, does the HTTP-POST
// and HTTP-Redirect bindings (base64, deflate) and XML signatures with System.Security.Cryptography.Xml;
// what it cannot verify (encrypted name IDs) it refuses. No identity provider is talked to.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Text;
using System.Web;
using System.Xml;
using ComponentSpace.SAML2.Assertions;
using ComponentSpace.SAML2.Exceptions;
using ComponentSpace.SAML2.Protocols;

namespace ComponentSpace.SAML2
{
    internal static class Saml
    {
        public const string Protocol = "urn:oasis:names:tc:SAML:2.0:protocol";
        public const string Assertion = "urn:oasis:names:tc:SAML:2.0:assertion";
        public const string Success = "urn:oasis:names:tc:SAML:2.0:status:Success";

        public static XmlElement Child(XmlElement e, string ns, string name)
        {
            foreach (XmlNode n in e.ChildNodes)
                if (n is XmlElement c && c.LocalName == name && c.NamespaceURI == ns)
                    return c;
            return null;
        }

        public static string Attr(XmlElement e, string name) => e.HasAttribute(name) ? e.GetAttribute(name) : null;

        public static bool Is(XmlElement e, string name) =>
            e != null && e.LocalName == name && e.NamespaceURI == Protocol && !string.IsNullOrEmpty(e.GetAttribute("ID"));

        public static string NewID() => "_" + Guid.NewGuid().ToString("N");

        public static XmlElement Start(string name, string id, string destination)
        {
            var doc = new XmlDocument { PreserveWhitespace = true };
            XmlElement e = doc.CreateElement("samlp", name, Protocol);
            doc.AppendChild(e);
            e.SetAttribute("ID", id);
            e.SetAttribute("Version", "2.0");
            e.SetAttribute("IssueInstant", DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture));
            if (!string.IsNullOrEmpty(destination))
                e.SetAttribute("Destination", destination);
            return e;
        }
    }
}

namespace ComponentSpace.SAML2.Profiles.SSOBrowser
{
    /// <summary>The service provider side of sending an authentication request.</summary>
    public static class ServiceProvider
    {
        public static void SendAuthnRequestByHTTPPost(HttpResponseBase response, string url, XmlElement request, string relayState) =>
            Bindings.HTTPPostBinding.Send(response.Output, url, "SAMLRequest", request, relayState, response.End);

        public static void SendAuthnRequestByHTTPRedirect(HttpResponseBase response, string url, XmlElement request, string relayState,
            AsymmetricAlgorithm key, string digestMethod) =>
            response.Redirect(Bindings.HTTPRedirectBinding.BuildUrl(url, "SAMLRequest", request, relayState, key, digestMethod), true);
    }
}

namespace ComponentSpace.SAML2.Exceptions
{
    public class SAMLEncryptionException : Exception
    {
        public SAMLEncryptionException(string message) : base(message) { }
    }
}

namespace ComponentSpace.SAML2.Assertions
{
    public class Issuer
    {
        public Issuer(string name) { NameIdentifier = name; }
        public string NameIdentifier { get; }
        internal XmlElement ToXml(XmlDocument doc)
        {
            XmlElement e = doc.CreateElement("saml", "Issuer", Saml.Assertion);
            e.InnerText = NameIdentifier ?? string.Empty;
            return e;
        }
    }

    public class NameID
    {
        private readonly XmlElement m_xml;
        public NameID(XmlElement xml) { m_xml = xml; NameIdentifier = xml?.InnerText; }
        public string NameIdentifier { get; }
        internal XmlElement ToXml(XmlDocument doc)
        {
            if (m_xml != null)
                return (XmlElement)doc.ImportNode(m_xml, true);
            XmlElement e = doc.CreateElement("saml", "NameID", Saml.Assertion);
            e.InnerText = NameIdentifier ?? string.Empty;
            return e;
        }
    }

    /// <summary>An encrypted name ID: kept as given; this stand-in decrypts and encrypts nothing and says so.</summary>
    public class EncryptedID
    {
        private readonly XmlElement m_xml;
        public EncryptedID(XmlElement xml) { m_xml = xml; }
        public EncryptedID(NameID nameId, AsymmetricAlgorithm key, EncryptionMethod method, object keyInfo) =>
            throw new SAMLEncryptionException("Encrypting a SAML name ID is not available (the SAML library stands in plainly)");
        public NameID Decrypt(AsymmetricAlgorithm key, object reserved) =>
            throw new SAMLEncryptionException("Decrypting a SAML name ID is not available (the SAML library stands in plainly)");
        internal XmlElement ToXml(XmlDocument doc) => (XmlElement)doc.ImportNode(m_xml, true);
    }
}

namespace ComponentSpace.SAML2.Protocols
{
    public class StatusCode
    {
        public StatusCode(string code) { Code = code; }
        public string Code { get; }
    }

    public class StatusMessage
    {
        public StatusMessage(string message) { Message = message; }
        public string Message { get; }
    }

    public class StatusDetail
    {
        public StatusDetail(XmlElement xml) { Details = xml.ChildNodes; }
        public XmlNodeList Details { get; }
    }

    public class Status
    {
        public Status() { }
        internal Status(XmlElement xml)
        {
            XmlElement c = Saml.Child(xml, Saml.Protocol, "StatusCode");
            if (c != null) StatusCode = new StatusCode(c.GetAttribute("Value"));
            c = Saml.Child(xml, Saml.Protocol, "StatusMessage");
            if (c != null) StatusMessage = new StatusMessage(c.InnerText);
            c = Saml.Child(xml, Saml.Protocol, "StatusDetail");
            if (c != null) StatusDetail = new StatusDetail(c);
        }
        public StatusCode StatusCode { get; set; }
        public StatusMessage StatusMessage { get; set; }
        public StatusDetail StatusDetail { get; set; }
        internal XmlElement ToXml(XmlDocument doc)
        {
            XmlElement e = doc.CreateElement("samlp", "Status", Saml.Protocol);
            XmlElement code = doc.CreateElement("samlp", "StatusCode", Saml.Protocol);
            code.SetAttribute("Value", StatusCode?.Code ?? string.Empty);
            e.AppendChild(code);
            if (StatusMessage != null)
                e.AppendChild(doc.CreateElement("samlp", "StatusMessage", Saml.Protocol)).InnerText = StatusMessage.Message ?? string.Empty;
            return e;
        }
    }

    public class SessionIndex
    {
        public SessionIndex(string index) { Index = index; }
        public string Index { get; }
    }

    /// <summary>What the request and response messages share: ID, destination, issuer.</summary>
    public abstract class SAMLMessage
    {
        protected SAMLMessage() { ID = Saml.NewID(); }
        protected SAMLMessage(XmlElement xml)
        {
            ID = xml.GetAttribute("ID");
            Destination = Saml.Attr(xml, "Destination");
            XmlElement issuer = Saml.Child(xml, Saml.Assertion, "Issuer");
            if (issuer != null) Issuer = new Issuer(issuer.InnerText.Trim());
        }
        public string ID { get; set; }
        public string Destination { get; set; }
        public Issuer Issuer { get; set; }
        protected XmlElement Start(string name)
        {
            XmlElement e = Saml.Start(name, ID, Destination);
            if (Issuer != null) e.AppendChild(Issuer.ToXml(e.OwnerDocument));
            return e;
        }
    }

    public abstract class StatusResponse : SAMLMessage
    {
        protected StatusResponse() { }
        protected StatusResponse(XmlElement xml) : base(xml)
        {
            InResponseTo = Saml.Attr(xml, "InResponseTo");
            XmlElement s = Saml.Child(xml, Saml.Protocol, "Status");
            Status = s == null ? new Status() : new Status(s);
        }
        public string InResponseTo { get; set; }
        public Status Status { get; set; }
        public bool IsSuccess() => Status?.StatusCode?.Code == Saml.Success;
        protected XmlElement StartResponse(string name)
        {
            XmlElement e = Start(name);
            if (!string.IsNullOrEmpty(InResponseTo)) e.SetAttribute("InResponseTo", InResponseTo);
            e.AppendChild((Status ?? new Status()).ToXml(e.OwnerDocument));
            return e;
        }
    }

    public class SAMLResponse : StatusResponse
    {
        public SAMLResponse(XmlElement xml) : base(xml)
        {
            foreach (XmlNode n in xml.ChildNodes)
                if (n is XmlElement c && c.NamespaceURI == Saml.Assertion && (c.LocalName == "Assertion" || c.LocalName == "EncryptedAssertion"))
                    Assertions.Add(c);
        }
        public static bool IsValid(XmlElement xml) => Saml.Is(xml, "Response");
        /// <summary>The assertions as their XML elements.</summary>
        public List<XmlElement> Assertions { get; } = new List<XmlElement>();
    }

    public class AuthnRequest : SAMLMessage
    {
        public XmlElement ToXml() => Start("AuthnRequest");
    }

    public class LogoutRequest : SAMLMessage
    {
        public LogoutRequest() { }
        public LogoutRequest(XmlElement xml) : base(xml)
        {
            Reason = Saml.Attr(xml, "Reason");
            XmlElement c = Saml.Child(xml, Saml.Assertion, "NameID");
            if (c != null) NameID = new NameID(c);
            c = Saml.Child(xml, Saml.Assertion, "EncryptedID");
            if (c != null) EncryptedID = new EncryptedID(c);
            foreach (XmlNode n in xml.ChildNodes)
                if (n is XmlElement s && s.LocalName == "SessionIndex" && s.NamespaceURI == Saml.Protocol)
                    SessionIndexes.Add(new SessionIndex(s.InnerText.Trim()));
        }
        public static bool IsValid(XmlElement xml) => Saml.Is(xml, "LogoutRequest");
        public string Reason { get; set; }
        public NameID NameID { get; set; }
        public EncryptedID EncryptedID { get; set; }
        public List<SessionIndex> SessionIndexes { get; } = new List<SessionIndex>();
        public XmlElement ToXml()
        {
            XmlElement e = Start("LogoutRequest");
            if (!string.IsNullOrEmpty(Reason)) e.SetAttribute("Reason", Reason);
            if (EncryptedID != null) e.AppendChild(EncryptedID.ToXml(e.OwnerDocument));
            else if (NameID != null) e.AppendChild(NameID.ToXml(e.OwnerDocument));
            foreach (SessionIndex s in SessionIndexes)
                e.AppendChild(e.OwnerDocument.CreateElement("samlp", "SessionIndex", Saml.Protocol)).InnerText = s.Index;
            return e;
        }
    }

    public class LogoutResponse : StatusResponse
    {
        public LogoutResponse() { }
        public LogoutResponse(XmlElement xml) : base(xml) { }
        public static bool IsValid(XmlElement xml) => Saml.Is(xml, "LogoutResponse");
        public XmlElement ToXml() => StartResponse("LogoutResponse");
    }

    /// <summary>Enveloped XML signatures of a SAML message (by its ID), checked and made with SignedXml.</summary>
    public static class SAMLMessageSignature
    {
        public static bool IsSigned(XmlElement xml) =>
            xml != null && xml.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl).Count > 0;

        /// <summary>True only when the message's own signature (over its ID) checks out with the certificate.</summary>
        public static bool Verify(XmlElement xml, X509Certificate2 cert)
        {
            if (xml == null || cert == null)
                return false;
            XmlElement sig = null;
            foreach (XmlNode n in xml.ChildNodes)
                if (n is XmlElement c && c.LocalName == "Signature" && c.NamespaceURI == SignedXml.XmlDsigNamespaceUrl)
                    sig = c;
            if (sig == null)
                return false;
            var doc = new XmlDocument { PreserveWhitespace = true };
            doc.LoadXml(xml.OuterXml);
            var signed = new SignedXml(doc.DocumentElement);
            signed.LoadXml((XmlElement)doc.DocumentElement.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)[0]);
            if (signed.SignedInfo.References.Count != 1 || ((Reference)signed.SignedInfo.References[0]).Uri != "#" + xml.GetAttribute("ID"))
                return false;
            try { return signed.CheckSignature(cert, true); }
            catch (CryptographicException) { return false; }
        }

        public static void Generate(XmlElement xml, AsymmetricAlgorithm key, X509Certificate2 cert, object reserved,
            string signatureMethod, string digestMethod)
        {
            var signed = new SignedXml(xml) { SigningKey = key };
            if (!string.IsNullOrEmpty(signatureMethod)) signed.SignedInfo.SignatureMethod = signatureMethod;
            signed.SignedInfo.CanonicalizationMethod = SignedXml.XmlDsigExcC14NTransformUrl;
            var reference = new Reference("#" + xml.GetAttribute("ID"));
            if (!string.IsNullOrEmpty(digestMethod)) reference.DigestMethod = digestMethod;
            reference.AddTransform(new XmlDsigEnvelopedSignatureTransform());
            reference.AddTransform(new XmlDsigExcC14NTransform());
            signed.AddReference(reference);
            if (cert != null)
            {
                signed.KeyInfo = new KeyInfo();
                signed.KeyInfo.AddClause(new KeyInfoX509Data(cert));
            }
            signed.ComputeSignature();
            XmlElement sig = (XmlElement)xml.OwnerDocument.ImportNode(signed.GetXml(), true);
            XmlElement issuer = Saml.Child(xml, Saml.Assertion, "Issuer");
            if (issuer != null) xml.InsertAfter(sig, issuer);
            else xml.PrependChild(sig);
        }
    }
}

namespace ComponentSpace.SAML2.Bindings
{
    /// <summary>HTTP-POST binding: an HTML form that posts the base64 message (and relay state) to the endpoint.</summary>
    public static class HTTPPostBinding
    {
        public static void SendRequest(HttpResponse response, string url, XmlElement xml, string relayState) =>
            Send(response.Output, url, "SAMLRequest", xml, relayState, response.End);

        public static void SendResponse(HttpResponse response, string url, XmlElement xml, string relayState) =>
            Send(response.Output, url, "SAMLResponse", xml, relayState, response.End);

        internal static void Send(TextWriter output, string url, string field, XmlElement xml, string relayState, Action end)
        {
            string value = Convert.ToBase64String(Encoding.UTF8.GetBytes(xml.OuterXml));
            var html = new StringBuilder("<html><body onload=\"document.forms[0].submit()\"><form method=\"post\" action=\"")
                .Append(HttpUtility.HtmlAttributeEncode(url)).Append("\"><input type=\"hidden\" name=\"").Append(field)
                .Append("\" value=\"").Append(value).Append("\"/>");
            if (!string.IsNullOrEmpty(relayState))
                html.Append("<input type=\"hidden\" name=\"RelayState\" value=\"").Append(HttpUtility.HtmlAttributeEncode(relayState)).Append("\"/>");
            html.Append("<noscript><input type=\"submit\" value=\"Continue\"/></noscript></form></body></html>");
            output.Write(html.ToString());
            end();
        }
    }

    /// <summary>HTTP-Redirect binding: the message deflated and base64 encoded on the query, signed over the query when a key is given.</summary>
    public static class HTTPRedirectBinding
    {
        public static void SendRequest(HttpResponse response, string url, XmlElement xml, string relayState, AsymmetricAlgorithm key, string digestMethod) =>
            response.Redirect(BuildUrl(url, "SAMLRequest", xml, relayState, key, digestMethod), true);

        public static void SendResponse(HttpResponse response, string url, XmlElement xml, string relayState, AsymmetricAlgorithm key, string digestMethod) =>
            response.Redirect(BuildUrl(url, "SAMLResponse", xml, relayState, key, digestMethod), true);

        internal static string BuildUrl(string url, string field, XmlElement xml, string relayState, AsymmetricAlgorithm key, string digestMethod)
        {
            byte[] raw = Encoding.UTF8.GetBytes(xml.OuterXml);
            var buffer = new MemoryStream();
            using (var deflate = new DeflateStream(buffer, CompressionMode.Compress, true))
                deflate.Write(raw, 0, raw.Length);
            var query = new StringBuilder(field).Append('=').Append(HttpUtility.UrlEncode(Convert.ToBase64String(buffer.ToArray())));
            if (!string.IsNullOrEmpty(relayState))
                query.Append("&RelayState=").Append(HttpUtility.UrlEncode(relayState));
            if (key is RSA rsa)
            {
                bool sha1 = digestMethod == SignedXml.XmlDsigSHA1Url;
                query.Append("&SigAlg=").Append(HttpUtility.UrlEncode(sha1 ? SignedXml.XmlDsigRSASHA1Url : "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256"));
                byte[] signature = rsa.SignData(Encoding.UTF8.GetBytes(query.ToString()), sha1 ? HashAlgorithmName.SHA1 : HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
                query.Append("&Signature=").Append(HttpUtility.UrlEncode(Convert.ToBase64String(signature)));
            }
            return url + (url.Contains("?") ? "&" : "?") + query;
        }
    }
}
