using System;
using System.Data;
using System.Globalization;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>A folder as the engines read it from the folders table, with the current user's rights on it.</summary>
    public partial class SILFolder
    {
        /// <summary>Folder types (folders.FolderType).</summary>
        public enum FolderTypes
        {
            Unknown = 0,
            Distribution = 4,
            Home = 7,
            Log = 10,
            WebPost = 19,
            Messages = 22,
            Mailbox = 25,
            Draft = 26,
            OrgRoot = 30,
            SubfolderLinked = 40,
            CorporateStorage = 50,
            MCLEJobInboxFolder = 51,
            CareUploadTargetFolder = 52,
            BackgroundUserFolder = 53,
        }

        public int ID { get; set; }
        public int ParentID { get; set; }
        public int InstID { get; set; }
        public string Name { get; set; } = string.Empty;
        public string Description { get; set; } = string.Empty;
        public string FolderPath { get; set; } = string.Empty;
        public string Path => FolderPath;
        public string PathHash { get; set; } = string.Empty;
        public string Owner { get; set; } = string.Empty;
        public int FolderType { get; set; }
        public int SystemType { get; set; }
        public int LinkID { get; set; }
        public int CleanType { get; set; }
        public string CleanTime { get; set; } = "0";
        public string SubfolderCleanTime { get; set; } = "0";
        public string NewTime { get; set; } = "0";
        public string Quota { get; set; } = "0";
        public int AllowFileOverwrite { get; set; }
        public int EnforceUniqueFilenames { get; set; }
        public int ParentInheritRights { get; set; }
        public int SenderReminderType { get; set; }
        public string SenderReminderTime { get; set; } = "0";
        public int RecipientReminderType { get; set; }
        public string RecipientReminderTime { get; set; } = "0";
        public int NoDownloadNotificationType { get; set; }
        public string NoDownloadNotificationTime { get; set; } = "0";
        public int PostUploadNotificationType { get; set; }
        public string ResponseTime { get; set; } = "0";
        public int HideHistory { get; set; }
        public int Thumbnails { get; set; }
        public int CustomSortField { get; set; }
        public string FileMasks { get; set; } = string.Empty;
        public int FileMaskRule { get; set; }
        public DateTime LastContentActivityStamp { get; set; }
        /// <summary>The current user's rights on the folder (bits of the folder relationship).</summary>
        public long Relationship { get; set; }
        public bool IsShared { get; set; }

        /// <summary>A virtual folder shows the content of the folder it links to.</summary>
        public bool IsVirtual() => FolderType == (int)ValvoVex.DMZ.ClassLib.FolderType.SUBFOLDER_LINKED && LinkID > 0;

        /// <summary>The folder with this ID, or null when there is none.</summary>
        public static SILFolder FromID(SILDBWrap wrap, string id)
        {
            if (wrap?.Connection == null || !int.TryParse(id, NumberStyles.Integer, CultureInfo.InvariantCulture, out int folderId))
                return null;
            DataSet ds = wrap.Connection.DoRead_DS("SELECT * FROM folders WHERE ID=@id",
                new System.Collections.Generic.Dictionary<string, object> { { "@id", folderId } }, out string reason);
            if (ds == null || ds.Tables.Count == 0 || ds.Tables[0].Rows.Count == 0)
                return null;
            return FromRow(ds.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Reads this object again from the folder with the given ID; a <paramref name="relationship"/>
        /// of 0 or more replaces the rights read with it. False when there is no such folder.
        /// </summary>
        public bool RepopGivenFolder(SILDBWrap wrap, int folderId, long relationship)
        {
            SILFolder f = FromID(wrap, folderId.ToString(CultureInfo.InvariantCulture));
            if (f == null)
                return false;
            foreach (var prop in typeof(SILFolder).GetProperties())
                if (prop.CanWrite)
                    prop.SetValue(this, prop.GetValue(f));
            if (relationship >= 0)
                Relationship = relationship;
            return true;
        }

        internal static SILFolder FromRow(DataRow r)
        {
            string S(string c) => r.Table.Columns.Contains(c) ? SILDBWrap.MakeNonNull(r[c]) : string.Empty;
            int I(string c) => int.TryParse(S(c), NumberStyles.Integer, CultureInfo.InvariantCulture, out int v) ? v : 0;
            var f = new SILFolder
            {
                ID = I("ID"),
                ParentID = I("ParentID"),
                InstID = I("InstID"),
                Name = S("Name"),
                Description = S("Description"),
                FolderPath = S("FolderPath"),
                Owner = S("Owner"),
                FolderType = I("FolderType"),
                SystemType = I("SystemType"),
                LinkID = I("LinkID"),
                CleanType = I("CleanType"),
                CleanTime = I("CleanTime").ToString(CultureInfo.InvariantCulture),
                SubfolderCleanTime = I("SubfolderCleanTime").ToString(CultureInfo.InvariantCulture),
                NewTime = I("NewTime").ToString(CultureInfo.InvariantCulture),
                Quota = (long.TryParse(S("Quota"), NumberStyles.Integer, CultureInfo.InvariantCulture, out long quota) ? quota : 0).ToString(CultureInfo.InvariantCulture),
                AllowFileOverwrite = I("AllowFileOverwrite"),
                EnforceUniqueFilenames = I("EnforceUniqueFilenames"),
                ParentInheritRights = I("ParentInheritRights"),
                SenderReminderType = I("SenderReminderType"),
                SenderReminderTime = I("SenderReminderTime").ToString(CultureInfo.InvariantCulture),
                RecipientReminderType = I("RecipientReminderType"),
                RecipientReminderTime = I("RecipientReminderTime").ToString(CultureInfo.InvariantCulture),
                NoDownloadNotificationType = I("NoDownloadNotificationType"),
                NoDownloadNotificationTime = I("NoDownloadNotificationTime").ToString(CultureInfo.InvariantCulture),
                PostUploadNotificationType = I("DeliveryReceipt"),
                ResponseType = I("ResponseType"),
                ResponseTime = I("ResponseTime").ToString(CultureInfo.InvariantCulture),
                ResponsePath = S("ResponsePath"),
                ResponseSubject = S("ResponseSubject"),
                ResponseText = S("ResponseText"),
                HideHistory = I("HideHistory"),
                Thumbnails = I("Thumbnail"),
                CustomSortField = I("CustomSortField"),
                FileMasks = S("FileMasks"),
                FileMaskRule = I("FileMaskRule"),
            };
            if (r.Table.Columns.Contains("LastContentActivityStamp") && r["LastContentActivityStamp"] is DateTime dt)
                f.LastContentActivityStamp = dt;
            if (r.Table.Columns.Contains("Permission") && long.TryParse(S("Permission"), out long perm))
                f.Relationship = perm;
            return f;
        }
    }
}
