using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Text;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Folder transactions of the machine interface: one named setting of a folder (read and
    /// changed), the maintenance settings, the user's relationship to a folder and the folders of a type.
    /// </summary>
    public partial class SILFolderEngine
    {
        /// <summary>The folder settings a named-setting transaction changes (folders columns); all are numbers but Description.</summary>
        private static readonly string[] ChangeableSettings =
        {
            "Description", "CleanType", "CleanTime", "SubfolderCleanTime", "NewTime", "Quota", "QuotaLevel", "QuotaAppliesToSubs",
            "AllowFileOverwrite", "EnforceUniqueFilenames", "HideHistory", "DeliveryReceipt", "NotificationStyle", "ParentInheritRights",
        };

        /// <summary>The settings a named-setting transaction reads: the changeable ones and what the folder's details show.</summary>
        private static readonly string[] ReadableSettings =
            ChangeableSettings.Concat(new[] { "ID", "InstID", "ParentID", "Name", "FolderPath", "FolderType", "SystemType", "Owner" }).ToArray();

        private static string SettingColumn(string[] names, string name) =>
            names.FirstOrDefault(n => string.Equals(n, (name ?? string.Empty).Trim(), StringComparison.OrdinalIgnoreCase));

        /// <summary>The value of the named setting of a folder the user may see (empty with the engine error otherwise).</summary>
        public string FolderGetSetting(string folderId, string settingName)
        {
            Engine.ClearError();
            string column = SettingColumn(ReadableSettings, settingName);
            if (column == null)
            {
                Fail(ErrBadValue, "Unknown folder setting " + settingName);
                return string.Empty;
            }
            if (!int.TryParse(folderId, NumberStyles.Integer, CultureInfo.InvariantCulture, out int id) || Visible(id) == null)
                return string.Empty;
            return Value("SELECT " + column + " FROM folders WHERE ID=@id", P("@id", id)) ?? string.Empty;
        }

        /// <summary>
        /// Changes the named setting of the folder (the user needs the right to change its settings):
        /// Description takes any text, the others a whole number (0 or more), ParentInheritRights a
        /// true/false value (the folder's rights are built again).
        /// </summary>
        public bool FolderChangeSetting(string folderId, string pathHash, string settingName, string value)
        {
            Engine.ClearError();
            string column = SettingColumn(ChangeableSettings, settingName);
            if (column == null)
                return Fail(ErrBadValue, "Unknown folder setting " + settingName);
            if (!int.TryParse(folderId, NumberStyles.Integer, CultureInfo.InvariantCulture, out int id))
                return Fail(ErrInvalidId, "Invalid folder ID " + folderId);
            if (column == "ParentInheritRights")
                return FolderChangeParentInheritRights(folderId, pathHash, SILUtility.StrToBool(value), true);
            if (ForSettings(id) == null)
                return false;
            if (column == "Description")
                return SetColumns(id, new Dictionary<string, object> { { column, value ?? string.Empty } });
            if (!long.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out long number) || number < 0)
                return Fail(ErrBadValue, "Invalid value " + value + " of folder setting " + column);
            return SetColumns(id, new Dictionary<string, object> { { column, number } });
        }

        /// <summary>The maintenance settings as the machine interface sends them, in the order of the other overload.</summary>
        public bool FolderChangeMaintenanceSettings(int folderId, string pathHash, string cleanType, string cleanTime,
            string subfolderCleanTime, string newTime, string quota, string quotaLevel, string quotaAppliesToSubfolders, bool audit, int reserved)
        {
            return FolderChangeMaintenanceSettings(folderId, pathHash, cleanType, cleanTime, subfolderCleanTime, newTime, quota, quotaLevel,
                quotaAppliesToSubfolders);
        }

        /// <summary>The current user's rights on the folder (the Relationship bits), 0 when the user has none or there is no such folder.</summary>
        public long FolderGetRelationship(string folderId)
        {
            Engine.ClearError();
            if (!int.TryParse(folderId, NumberStyles.Integer, CultureInfo.InvariantCulture, out int id))
                return 0;
            DataRow r = Row("SELECT * FROM folders WHERE ID=@f AND InstID=@inst", P("@f", id, "@inst", User.InstID));
            if (r == null)
                return 0;
            long rights = RightsOn(SILFolder.FromRow(r));
            return rights < 0 ? 0 : rights;
        }

        /// <summary>The rights of a relationship (as a number) as Relationship_* elements of 1 or 0.</summary>
        public string FolderUserNiceXMLRelationship(string relationship)
        {
            long.TryParse(relationship, NumberStyles.Integer, CultureInfo.InvariantCulture, out long rel);
            var sb = new StringBuilder();
            SILUtility.MakeTag(sb, "Relationship_Admin", Flag(rel, 25));
            SILUtility.MakeTag(sb, "Relationship_DeleteFiles", Flag(rel, 23));
            SILUtility.MakeTag(sb, "Relationship_ListFiles", Flag(rel, 22));
            SILUtility.MakeTag(sb, "Relationship_Interest", Flag(rel, 0));
            SILUtility.MakeTag(sb, "Relationship_ReadFiles", Flag(rel, 20));
            SILUtility.MakeTag(sb, "Relationship_WriteFiles", Flag(rel, 21));
            SILUtility.MakeTag(sb, "Relationship_XSubs", Flag(rel, 2));
            return sb.ToString();
        }

        /// <summary>The rights (folderperms) of the organization's folders that have access entries but no rights rows yet are built.</summary>
        public void FolderBuildFolderPermsIfNeeded()
        {
            DataTable t = Rows("SELECT DISTINCT folderuser.FolderID FROM folderuser INNER JOIN folders ON folders.ID=folderuser.FolderID " +
                               "LEFT JOIN folderperms ON folderperms.ID=folderuser.FolderID WHERE folders.InstID=@inst AND folderperms.ID IS NULL",
                               P("@inst", User.InstID));
            if (t == null)
                return;
            foreach (DataRow r in t.Rows)
                RebuildFolderPerms(I(r, "FolderID"));
        }

        /// <summary>The folders of the given type (FolderType) that the user may see, as &lt;Folder&gt; elements ordered by path.</summary>
        public string FolderListAllForType(string folderType)
        {
            Engine.ClearError();
            if (!int.TryParse(folderType, NumberStyles.Integer, CultureInfo.InvariantCulture, out int type))
            {
                Fail(ErrBadValue, "Invalid folder type " + folderType);
                return string.Empty;
            }
            var parms = new Dictionary<string, object> { { "@me", User.Username }, { "@type", type } };
            string from = VisibleFrom(parms);
            List<SILFolder> folders = ToFolders(Rows("SELECT folders.*, folderperms.Permission " + from +
                                                     " AND folders.FolderType=@type ORDER BY folders.FolderPath", parms));
            return folders == null ? string.Empty : string.Concat(folders.Select(FolderXml));
        }
    }
}
