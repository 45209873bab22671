using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Xml;
using ValvoVex.DMZ.Application.Contracts.Files.Enum;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Bundle downloads (download.aspx FileIDList, machine "bundledownload" and "filedownload" in a
    /// format other than 31): files of XML records, as web posts are stored (one element per form
    /// field), read together and handed over in one buffer as CSV (file type 3) or XML (file type 4).
    /// </summary>
    public partial class SILFileEngine
    {
        /// <summary>
        /// Reads the first <paramref name="count"/> files of the list, each of which the user must be
        /// allowed to download, and puts them into <paramref name="contents"/>: CSV with a heading of
        /// the field names of all the files and one line per file, or an XML document with one File
        /// element (its ID as attribute) around each file's elements. Each file read is audited as a
        /// download. False with the engine error (and the failing file audited) when a file cannot be
        /// read or converted, or the format is neither CSV nor XML.
        /// </summary>
        public bool FileINLISTReadBuffer(string[] fileIds, int count, int format, string agentBrand, string agentVersion, string ipAddress, ref string contents)
        {
            Engine.ClearError();
            contents = string.Empty;
            if (format != (int)FileTypeEnum.CSV && format != (int)FileTypeEnum.XML)
                return Fail(2060, "Files cannot be downloaded together in format " + format);

            var files = new List<KeyValuePair<DataRow, XmlElement>>();
            foreach (string fileId in (fileIds ?? new string[0]).Take(count))
            {
                DataRow r = FileRow(fileId, "download");
                XmlElement records = r == null ? null : ReadRecords(r, fileId);
                if (records == null)
                {
                    Engine.LogAuditLong(AuditLogActions.File.Download, User.InstID, User.Username, r?["FolderID"], r == null ? string.Empty : S(r, "FolderPath"), fileId,
                        r == null ? string.Empty : S(r, "OriginalFilename"), string.Empty, string.Empty, ipAddress, Engine.ErrorCode, message: Engine.ErrorDescription,
                        agentBrand: agentBrand ?? string.Empty, agentVersion: agentVersion ?? string.Empty);
                    return false;
                }
                files.Add(new KeyValuePair<DataRow, XmlElement>(r, records));
            }

            contents = format == (int)FileTypeEnum.CSV ? RecordsToCsv(files.Select(f => f.Value)) : RecordsToXml(files);
            foreach (var f in files)
                Engine.LogAuditLong(AuditLogActions.File.Download, User.InstID, User.Username, f.Key["FolderID"], S(f.Key, "FolderPath"), S(f.Key, "ID"),
                    S(f.Key, "OriginalFilename"), string.Empty, string.Empty, ipAddress, 0, xferSize: S(f.Key, "FileSize"),
                    agentBrand: agentBrand ?? string.Empty, agentVersion: agentVersion ?? string.Empty);
            return true;
        }

        /// <summary>
        /// For a copy or move in a format (3 CSV or 4 XML; the 056 SDK's FileCopyAndConvert and
        /// FileMoveAndConvert send it): the file's records converted as FileINLISTReadBuffer hands over
        /// a list of this one file, in the character set of the file's flags, and its name with ".csv" or
        /// ".xml" appended as download.aspx names such a download. Without a format (empty or 0) no
        /// content and no name: a plain copy. False with the engine error when it cannot be converted.
        /// </summary>
        private bool Converted(DataRow r, string fileId, string format, out int type, out string name, out byte[] content)
        {
            name = string.Empty;
            content = null;
            int.TryParse(format, out type);
            if (string.IsNullOrEmpty(format) || format == "0")
                return true;
            if (type != (int)FileTypeEnum.CSV && type != (int)FileTypeEnum.XML)
                return Fail(2060, "Files cannot be converted to format " + format);
            XmlElement records = ReadRecords(r, fileId);
            if (records == null)
                return false;
            string text = type == (int)FileTypeEnum.CSV ? RecordsToCsv(new[] { records }) : RecordsToXml(new[] { new KeyValuePair<DataRow, XmlElement>(r, records) });
            content = Globs.objUtility.MiscBitFieldToCharset(I(r, "MiscBitField")).GetBytes(text);
            name = S(r, "OriginalFilename") + (type == (int)FileTypeEnum.CSV ? ".csv" : ".xml");
            return true;
        }

        /// <summary>The file's content from the file store (in the character set of its flags) as the children of a File element; null with the engine error.</summary>
        private XmlElement ReadRecords(DataRow r, string fileId)
        {
            string text;
            try
            {
                byte[] data = Core.Cryptography.Encryption.DecryptFromFile(StorePath(r["InstID"], r["FolderID"], fileId), Globs.FileSystemFactory.Create());
                text = Globs.objUtility.MiscBitFieldToCharset(I(r, "MiscBitField")).GetString(data).Trim();
            }
            catch (Exception ex)
            {
                Fail(3000, "Unable to read the file: " + ex.Message);
                return null;
            }
            if (text.StartsWith("<?xml", StringComparison.Ordinal))
                text = text.Substring(text.IndexOf("?>", StringComparison.Ordinal) + 2);
            try
            {
                return Core.Xml.GetSafeNonValidatingXmlDocumentFromString("<File>" + text + "</File>").DocumentElement;
            }
            catch (XmlException ex)
            {
                Fail(3000, "File " + fileId + " does not hold XML records: " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// A heading of the field names in the order first met, then one line per file (values of a
        /// field given more than once joined by commas), written as the reports write CSV.
        /// </summary>
        private static string RecordsToCsv(IEnumerable<XmlElement> files)
        {
            var columns = new List<string>();
            var lines = new List<Dictionary<string, string>>();
            foreach (XmlElement file in files)
            {
                var line = new Dictionary<string, string>(StringComparer.Ordinal);
                foreach (XmlElement field in file.ChildNodes.OfType<XmlElement>())
                {
                    if (!columns.Contains(field.Name))
                        columns.Add(field.Name);
                    line[field.Name] = line.TryGetValue(field.Name, out string before) ? before + "," + field.InnerText : field.InnerText;
                }
                lines.Add(line);
            }
            var table = new DataTable();
            foreach (string column in columns)
                table.Columns.Add(column);
            foreach (var line in lines)
                table.Rows.Add(columns.Select(c => line.TryGetValue(c, out string v) ? (object)v : DBNull.Value).ToArray());
            using (DataTableReader reader = table.CreateDataReader())
                return DbConn.DR2CSV(reader, true, ",", "\"", true);
        }

        /// <summary>&lt;Files&gt; with a &lt;File ID="..."&gt; holding each file's elements.</summary>
        private static string RecordsToXml(IEnumerable<KeyValuePair<DataRow, XmlElement>> files)
        {
            var doc = new XmlDocument();
            doc.AppendChild(doc.CreateXmlDeclaration("1.0", null, null));
            XmlElement root = doc.CreateElement("Files");
            doc.AppendChild(root);
            foreach (var f in files)
            {
                var file = (XmlElement)doc.ImportNode(f.Value, true);
                file.SetAttribute("ID", S(f.Key, "ID"));
                root.AppendChild(file);
            }
            return doc.OuterXml;
        }
    }
}
