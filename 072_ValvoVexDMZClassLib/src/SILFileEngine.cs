using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.FileSystem.Azure;
using ValvoVex.DMZ.Core.FileSystem.Local;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;

namespace ValvoVex.DMZ.ClassLib
{
    public partial class SILEngine
    {
        private SILFileEngine m_fileEngine;

        public SILFileEngine fileEngine => m_fileEngine ?? (m_fileEngine = new SILFileEngine(this, m_globs));
    }

    public partial class SILGlobals
    {
        private IFileSystemFactory m_fileSystemFactory;

        /// <summary>
        /// The file store: Azure blob storage when the settings enable it, else the local folder
        /// (FilesBaseDir).
        /// </summary>
        public IFileSystemFactory FileSystemFactory
        {
            get
            {
                if (m_fileSystemFactory == null)
                {
                    var config = new DefaultConfigurationProvider();
                    if (config.GetConfiguration<AzureBlobSettings>().IsEnabled)
                        m_fileSystemFactory = new AzureFileSystemFactory(Logger, config);
                    else
                        m_fileSystemFactory = new LocalFileSystemFactory(Logger, config);
                }
                return m_fileSystemFactory;
            }
        }
    }

    /// <summary>File operations: files are rows of the files table with their content, encrypted, in the file store.</summary>
    public partial class SILFileEngine
    {
        private readonly SILEngine m_engine;
        private readonly SILGlobals m_globs;

        public SILFileEngine(SILEngine engine, SILGlobals globs)
        {
            m_engine = engine;
            m_globs = globs;
        }

        /// <summary>A new random file ID (9 digits) not yet in the files table.</summary>
        public string FileMakeNewID()
        {
            while (true)
            {
                long id = 100000000 + ValvoVex.DMZ.Core.Cryptography.RNG.GenerateRandomInt(900000000);
                string s = id.ToString(CultureInfo.InvariantCulture);
                if (!m_globs.objWrap.Exists("SELECT 1 FROM files WHERE ID=" + s))
                    return s;
            }
        }

        /// <summary>One column of a file's row ("" when there is none; "*ERROR*" when it cannot be read). The third argument is not used.</summary>
        public string FileGetField(string fileId, string field, int reserved)
        {
            long.TryParse(fileId, NumberStyles.Integer, CultureInfo.InvariantCulture, out long id);
            return m_globs.objWrap.GetValue("SELECT " + m_globs.objWrap.EscapeName(field) + " FROM files WHERE ID=" + id.ToString(CultureInfo.InvariantCulture), field);
        }

        /// <summary>
        /// Saves a text as a new file in the folder: the content is encrypted into the file store, then
        /// the files row is added. Returns 40 with the new ID in <paramref name="newFileId"/>, or 10
        /// (see ErrorDescription).
        /// </summary>
        public int FileSaveBuffer(int folderId, string reserved1, string reserved2, string originalFileType, string currentFileType,
            string fileName, long fileSize, string comment, string reserved3, string buffer, ref string newFileId, bool overwrite, bool notify)
        {
            m_engine.ClearError();
            var wrap = m_globs.objWrap;
            string instId = wrap.GetValue("SELECT InstID FROM folders WHERE ID=" + folderId.ToString(CultureInfo.InvariantCulture), "InstID");
            if (instId.Length == 0 || instId == SILDBWrap.ERROR_VALUE)
            {
                m_engine.SetError(2020, "Folder " + folderId + " was not found");
                return (int)SILConst.EXIT_ERROR;
            }
            string fileId = FileMakeNewID();
            byte[] content = Encoding.UTF8.GetBytes(buffer ?? string.Empty);
            byte[] hash;
            try
            {
                hash = ValvoVex.DMZ.Core.Cryptography.Encryption.EncryptToFile(
                    new DataFilePath(int.Parse(instId, CultureInfo.InvariantCulture), folderId, fileId), content, m_globs.FileSystemFactory.Create());
            }
            catch (Exception ex)
            {
                m_engine.SetError(3000, "Unable to store file " + fileName + ": " + ex.Message);
                return (int)SILConst.EXIT_ERROR;
            }

            var values = new SILDictionary<string, string>(string.Empty);
            values.Add("ID", fileId);
            values.Add("InstID", instId);
            values.Add("FolderID", folderId.ToString(CultureInfo.InvariantCulture));
            values.Add("Name", fileName ?? string.Empty);
            values.Add("OriginalFilename", fileName ?? string.Empty);
            values.Add("FileSize", content.LongLength.ToString(CultureInfo.InvariantCulture));
            values.Add("Hash", hash == null ? string.Empty : ByteArrayUtility.Convert.ToHex(hash));
            values.Add("Deleted", "0");
            values.Add("UploadStamp", wrap.NiceNow(true));
            values.Add("UploadUsername", m_globs.objUser.Username);
            values.Add("UploadComment", comment ?? string.Empty);
            values.Add("OriginalFileTypeID", originalFileType ?? "0");
            values.Add("CurrentFileTypeID", currentFileType ?? "0");
            string table = "files";
            SILDictionary<string, string> none = null;
            if (wrap.DoInsertQuery(ref table, ref values, ref none) != (int)SILConst.EXIT_SUCCESS)
            {
                m_engine.SetError(1000, "Unable to add file " + fileName + ": " + wrap.LastError);
                return (int)SILConst.EXIT_ERROR;
            }
            newFileId = fileId;
            return (int)SILConst.EXIT_SUCCESS;
        }
    }
}
