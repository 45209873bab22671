using System;
using System.Data;
using System.Globalization;
using System.Text;

namespace ValvoVex.DMZ.ClassLib
{
    public partial class SILFile
    {
        /// <summary>The file's flags (files.MiscBitField); bit 3: its text is UTF-8.</summary>
        public int MiscBitField { get; set; }
    }

    public partial class SILFileEngine
    {
        /// <summary>
        /// The content of a file the user may download, read from the file store as text in the
        /// given character set; success false with the engine error otherwise.
        /// </summary>
        public void FileReadRaw(string fileId, string agentBrand, string agentVersion, string ipAddress, ref string contentId, bool wholeFile,
            Encoding charset, ref string contents, ref bool success, int reserved)
        {
            Engine.ClearError();
            success = false;
            DataRow r = FileRow(fileId, "download");
            if (r == null)
                return;
            byte[] data;
            try
            {
                data = Core.Cryptography.Encryption.DecryptFromFile(StorePath(r["InstID"], r["FolderID"], fileId), Globs.FileSystemFactory.Create());
            }
            catch (Exception ex)
            {
                Fail(3000, "Unable to read the file: " + ex.Message);
                return;
            }
            contents = (charset ?? Core.Constants.AnsiEncoding).GetString(data);
            contentId = S(r, "ID");
            success = true;
        }
    }
}
