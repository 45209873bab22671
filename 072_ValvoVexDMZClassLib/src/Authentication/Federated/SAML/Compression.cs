using System;
using System.IO;
using System.IO.Compression;
using System.Xml;

namespace ValvoVex.DMZ.ClassLib.Authentication.Federated.SAML
{
    /// <summary>Compressed XML as clients send it (a SAML assertion: deflated with a zlib header, then Base64).</summary>
    public static class Compression
    {
        public static class Xml
        {
            /// <summary>The document of Base64 text holding zlib-deflated XML (trailing zero bytes are ignored).</summary>
            public static XmlDocument InflateXmlDocumentFromBase64String(string base64)
            {
                byte[] data = Convert.FromBase64String(base64 ?? string.Empty);
                if (data.Length < 2)
                    throw new InvalidDataException("No compressed data");
                using (var input = new MemoryStream(data, 2, data.Length - 2))
                using (var inflate = new DeflateStream(input, CompressionMode.Decompress))
                {
                    var doc = new XmlDocument { XmlResolver = null };
                    doc.Load(XmlReader.Create(inflate, new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null }));
                    return doc;
                }
            }
        }
    }
}
