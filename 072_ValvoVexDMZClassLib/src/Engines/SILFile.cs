using System;
using System.Data;
using System.Globalization;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>A file as the engines read it from the files table.</summary>
    public partial class SILFile
    {
        public string ID { get; set; }
        public string Name { get; set; }
        public string OriginalFilename { get; set; }
        public string Path { get; set; }
        public long FileSize { get; set; }
        public DateTime UploadStamp { get; set; }
        public string OrgID { get; set; }
        public string FolderID { get; set; }
        public int OriginalFileTypeID { get; set; }
        public int CurrentFileTypeID { get; set; }
        public string UploadComment { get; set; }
        public string UploadIP { get; set; }
        public string UploadAgentBrand { get; set; }
        public string UploadAgentVersion { get; set; }
        public int UploadIntegrity { get; set; }
        public string UploadUsername { get; set; }
        public string UploadUserRealname { get; set; }
        public int DownloadCount { get; set; }
        public string Hash { get; set; }
        public string DLPViolation { get; set; }
        public int DLPMetaData { get; set; }
        public bool IsNew { get; set; }

        internal static SILFile FromRow(DataRow r, string folderPath)
        {
            string S(string c) => r.Table.Columns.Contains(c) ? SILDBWrap.MakeNonNull(r[c]) : string.Empty;
            int I(string c) => int.TryParse(S(c), NumberStyles.Integer, CultureInfo.InvariantCulture, out int v) ? v : 0;
            var f = new SILFile
            {
                ID = S("ID"),
                Name = S("OriginalFilename"),
                OriginalFilename = S("OriginalFilename"),
                Path = (folderPath == "/" ? string.Empty : folderPath) + "/" + S("OriginalFilename"),
                FileSize = long.TryParse(S("FileSize"), out long size) ? size : 0,
                OrgID = S("InstID"),
                FolderID = S("FolderID"),
                OriginalFileTypeID = I("OriginalFileTypeID"),
                CurrentFileTypeID = I("CurrentFileTypeID"),
                UploadComment = S("UploadComment"),
                UploadIP = S("UploadIP"),
                UploadAgentBrand = S("UploadAgentBrand"),
                UploadAgentVersion = S("UploadAgentVersion"),
                UploadIntegrity = I("UploadIntegrity"),
                UploadUsername = S("UploadUsername"),
                UploadUserRealname = S("UploadUserRealname"),
                DownloadCount = I("DownloadCount"),
                Hash = S("Hash"),
                DLPViolation = S("DLPViolation"),
                DLPMetaData = I("DLPMetaData"),
                IsNew = I("IsNew") != 0,
                MiscBitField = I("MiscBitField"),
            };
            if (r.Table.Columns.Contains("UploadStamp") && r["UploadStamp"] is DateTime dt)
                f.UploadStamp = dt;
            return f;
        }
    }
}
