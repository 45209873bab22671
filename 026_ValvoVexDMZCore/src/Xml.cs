using System.IO;
using System.Xml;

namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// XML documents and readers that resolve no external entities and process no DTD (no XXE).
    /// </summary>
    public static class Xml
    {
        private static XmlReaderSettings SafeReaderSettings()
        {
            return new XmlReaderSettings
            {
                DtdProcessing = DtdProcessing.Prohibit,
                XmlResolver = null,
                ValidationType = ValidationType.None
            };
        }

        /// <summary>
        /// An empty document that resolves no external resources.
        /// </summary>
        public static XmlDocument GetSafeXmlDocument()
        {
            return new XmlDocument { XmlResolver = null };
        }

        public static XmlReader GetSafeNonValidatingXmlReader(Stream input)
        {
            return XmlReader.Create(input, SafeReaderSettings());
        }

        public static XmlReader GetSafeNonValidatingXmlReaderFromString(string xml)
        {
            return XmlReader.Create(new StringReader(xml), SafeReaderSettings());
        }

        public static XmlDocument GetSafeNonValidatingXmlDocument(Stream input)
        {
            XmlDocument document = GetSafeXmlDocument();
            using (XmlReader reader = GetSafeNonValidatingXmlReader(input))
                document.Load(reader);
            return document;
        }

        /// <summary>
        /// Loads the XML file at the path.
        /// </summary>
        public static XmlDocument GetSafeNonValidatingXmlDocument(string path)
        {
            using (var input = File.OpenRead(path))
                return GetSafeNonValidatingXmlDocument(input);
        }

        public static XmlDocument GetSafeNonValidatingXmlDocumentFromString(string xml)
        {
            XmlDocument document = GetSafeXmlDocument();
            using (XmlReader reader = GetSafeNonValidatingXmlReaderFromString(xml))
                document.Load(reader);
            return document;
        }

        /// <summary>
        /// The document as XML text.
        /// </summary>
        public static string ToXmlString(XmlDocument document)
        {
            return document.OuterXml;
        }
    }
}
