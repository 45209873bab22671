using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.PublicLink;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Core.Cryptography;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Public links: a random ID that lets anyone download one file until it expires or its download limit is reached.</summary>
    public interface IPublicLinkEngine
    {
        FilePublicLinkDto CreateFilePublicLink(string fileId, string expirationValue, ExpirationTypeEnum expirationType, int? downloadLimit);

        bool DeleteFilePublicLink(string fileId, string linkId);

        List<FilePublicLinkDto> GetFilePublicLinks(ref OutCollectionInfo collectionInfo, string fileId, string linkId);

        List<FilePublicLinkDto> GetFilePublicLinks(ref OutCollectionInfo collectionInfo, string fileId, string linkId, string reserved,
            int pageNum, int perPage, string sortBy, bool sortAscending);
    }

    public partial class SILPublicLinkEngine : SILSubEngine, IPublicLinkEngine
    {
        private readonly SILEngine m_engine;
        private readonly SILGlobals m_globs;

        public SILPublicLinkEngine(SILEngine engine, SILGlobals globs)
        {
            m_engine = engine;
            m_globs = globs;
        }

        protected override SILEngine Engine => m_engine;
        protected override SILGlobals Globs => m_globs;

        /// <summary>The expiry of a link created now: the value counts hours, days, weeks or months, or is a date.</summary>
        public static DateTime? ExpiryOf(DateTime created, string value, ExpirationTypeEnum type)
        {
            if (type == ExpirationTypeEnum.Date)
                return DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime d) ? d : (DateTime?)null;
            if (!int.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out int n) || n <= 0)
                return null;
            switch (type)
            {
                case ExpirationTypeEnum.Hour: return created.AddHours(n);
                case ExpirationTypeEnum.Day: return created.AddDays(n);
                case ExpirationTypeEnum.Week: return created.AddDays(7 * n);
                default: return created.AddMonths(n);
            }
        }

        public FilePublicLinkDto CreateFilePublicLink(string fileId, string expirationValue, ExpirationTypeEnum expirationType, int? downloadLimit)
        {
            Engine.ClearError();
            SILFile file = Engine.fileEngine.FileGetDetails(fileId);
            if (file == null)
                return null;
            if (!User.MayXF(User.InstID, file.FolderID, 0, 0, string.Empty, "share"))
            {
                Fail(ErrForbidden, "Not allowed to share file " + fileId);
                return null;
            }
            DateTime now = DateTime.Now;
            DateTime? expires = ExpiryOf(now, expirationValue, expirationType);
            if (expires == null || expires <= now)
            {
                Fail(ErrBadValue, "Invalid expiration " + expirationValue + " " + expirationType);
                return null;
            }
            if (downloadLimit.HasValue && downloadLimit.Value < 1)
            {
                Fail(ErrBadValue, "Invalid download limit " + downloadLimit);
                return null;
            }
            var bytes = new byte[24];
            RNG.GetBytes(bytes);
            string id = Convert.ToBase64String(bytes).Replace('+', '-').Replace('/', '_').TrimEnd('=');
            if (!Exec("INSERT INTO publiclinks (ID, InstID, FileID, Creator, CreateStamp, ExpireStamp, ExpirationValue, ExpirationType, DownloadLimit, DownloadCount) VALUES (@id, @i, @f, @c, @now, @exp, @ev, @et, @dl, 0)",
                    P("@id", id, "@i", User.InstID, "@f", fileId, "@c", User.Username, "@now", now, "@exp", expires.Value, "@ev", expirationValue, "@et", (int)expirationType,
                      "@dl", downloadLimit.HasValue ? (object)downloadLimit.Value : DBNull.Value)))
                return null;
            var info = new OutCollectionInfo();
            return GetFilePublicLinks(ref info, fileId, id).FirstOrDefault();
        }

        public bool DeleteFilePublicLink(string fileId, string linkId)
        {
            Engine.ClearError();
            if (Engine.fileEngine.FileGetDetails(fileId) == null)
                return false;
            if (Count("SELECT COUNT(*) FROM publiclinks WHERE ID=@id AND FileID=@f", P("@id", linkId ?? string.Empty, "@f", fileId)) == 0)
                return Fail(ErrUserNotFound, "Public link " + linkId + " was not found");
            return Exec("DELETE FROM publiclinks WHERE ID=@id AND FileID=@f", P("@id", linkId, "@f", fileId));
        }

        public List<FilePublicLinkDto> GetFilePublicLinks(ref OutCollectionInfo collectionInfo, string fileId, string linkId) =>
            GetFilePublicLinks(ref collectionInfo, fileId, linkId, string.Empty, 1, -1, string.Empty, true);

        public List<FilePublicLinkDto> GetFilePublicLinks(ref OutCollectionInfo collectionInfo, string fileId, string linkId, string reserved,
            int pageNum, int perPage, string sortBy, bool sortAscending)
        {
            Engine.ClearError();
            SILFile file = Engine.fileEngine.FileGetDetails(fileId);
            if (file == null)
                return null;
            var parms = P("@f", fileId);
            string from = "FROM publiclinks LEFT JOIN users ON users.Username=publiclinks.Creator WHERE publiclinks.FileID=@f";
            if (!string.IsNullOrEmpty(linkId))
            {
                from += " AND publiclinks.ID=@id";
                parms["@id"] = linkId;
            }
            DataTable t = Page("SELECT publiclinks.*, users.*", from, parms, ref collectionInfo, pageNum, perPage,
                "publiclinks." + SortColumn(sortBy, "CreateStamp", "CreateStamp", "ExpireStamp", "DownloadCount"), sortAscending);
            string baseUrl = Globs.objUtility.GetURLHuman(User.InstBaseURL);
            return t?.Rows.Cast<DataRow>().Select(r => new FilePublicLinkDto
            {
                Id = S(r, "ID"),
                Url = baseUrl + "/publiclinks.aspx?Arg01=" + S(r, "ID"),
                DownloadLimit = r["DownloadLimit"] is DBNull ? (int?)null : I(r, "DownloadLimit"),
                DownloadCount = I(r, "DownloadCount"),
                ExpirationValue = S(r, "ExpirationValue"),
                ExpirationType = (ExpirationTypeEnum)I(r, "ExpirationType"),
                CreationDate = D(r, "CreateStamp"),
                ExpirationDate = D(r, "ExpireStamp"),
                Creator = r.Table.Columns.Contains("Username") && !(r["Username"] is DBNull) ? SILUser.FromRow(r) : null,
                OrgId = I(r, "InstID"),
                File = AutoMapperless(file),
            }).ToList();
        }

        private static ValvoVex.DMZ.Application.Contracts.Files.FileDto AutoMapperless(SILFile f) => new ValvoVex.DMZ.Application.Contracts.Files.FileDto
        {
            Id = f.ID, Name = f.Name, Path = f.Path, Size = f.FileSize, UploadStamp = f.UploadStamp, OrgID = f.OrgID, FolderID = f.FolderID,
            OriginalFilename = f.OriginalFilename, Hash = f.Hash, UploadUsername = f.UploadUsername, DownloadCount = f.DownloadCount,
        };

        /// <summary>
        /// True when the link exists for this file, has not expired and has downloads left (the
        /// download is counted when it ends, SILLargeXfer.EndLargeFileDownload).
        /// </summary>
        internal bool IsLinkValidForFile(string linkId, string fileId)
        {
            DataRow r = Row("SELECT * FROM publiclinks WHERE ID=@id AND FileID=@f", P("@id", linkId ?? string.Empty, "@f", fileId ?? string.Empty));
            if (r == null)
                return Fail(ErrUserNotFound, "Public link " + linkId + " was not found");
            if (D(r, "ExpireStamp") <= DateTime.Now)
                return Fail(2104, "The public link has expired");
            if (!(r["DownloadLimit"] is DBNull) && I(r, "DownloadCount") >= I(r, "DownloadLimit"))
                return Fail(2105, "The public link's download limit is reached");
            return true;
        }
    }
}
