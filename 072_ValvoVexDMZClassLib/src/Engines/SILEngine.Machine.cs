using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>System transactions of the machine interface (sysEngine is the engine itself).</summary>
    public partial class SILEngine
    {
        /// <summary>Timeout in seconds of the engine's long database commands.</summary>
        public int DBTimeout { get; set; } = 30;

        /// <summary>
        /// The licence state of a feature (Arg01, a feature number; the web interface's feature 2
        /// when none is given): &lt;License&gt; with Licensed 1/0, the serial, days left and limit.
        /// Without a valid licence Licensed is 0.
        /// </summary>
        public string SysCheckLicense(string feature)
        {
            if (!int.TryParse(feature, NumberStyles.Integer, CultureInfo.InvariantCulture, out int f))
                f = 2;
            return LicenseXml(f);
        }

        /// <summary>The licence state of the gateway (feature 1, the servers' and agents' feature).</summary>
        public string SysCheckLicenseGw => LicenseXml(1);

        private string LicenseXml(int feature)
        {
            string serial = string.Empty;
            int daysLeft = 0, limit = 0;
            bool valid = m_globs.objUtility.FeatureIsValid(feature, ref serial, ref daysLeft, ref limit);
            var sb = new StringBuilder();
            SILUtility.StartTag(sb, "License");
            SILUtility.MakeTag(sb, "Feature", feature);
            SILUtility.MakeTag(sb, "Licensed", SILUtility.BoolToStr(valid));
            SILUtility.MakeTag(sb, "Serial", serial);
            SILUtility.MakeTag(sb, "DaysLeft", daysLeft);
            SILUtility.MakeTag(sb, "Limit", limit);
            SILUtility.EndTag(sb, "License");
            return sb.ToString();
        }
    }

    /// <summary>Folder kinds and the folder of a reference (machine interface).</summary>
    public partial class SILFolder
    {
        public bool IsMailbox => FolderType == ValvoVex.DMZ.ClassLib.FolderTypes.FTYPE_MAILBOX;

        public bool IsDistrib => FolderType == ValvoVex.DMZ.ClassLib.FolderTypes.FTYPE_DISTRIBUTION;

        public bool IsWebpost => FolderType == ValvoVex.DMZ.ClassLib.FolderTypes.FTYPE_WEBPOST;

        /// <summary>The folder of the ID (with the path hash it was reached by), or null.</summary>
        public static SILFolder FromID(SILGlobals globs, string id, string pathHash, long relationship)
        {
            SILFolder f = FromID(globs.objWrap, id);
            if (f != null)
                f.PathHash = pathHash ?? string.Empty;
            return f;
        }
    }

    public partial class SILFolderEngine
    {
        /// <summary>Deletes the folder (reached with the path hash) as FolderDelete does.</summary>
        public bool FolderDelete(int folderId, string pathHash, bool audit, List<string> clearByFolder, List<string> clearByTarget, bool clearFolderPerms)
        {
            return FolderDelete(folderId, audit, ref clearByFolder, ref clearByTarget, clearFolderPerms);
        }
    }

    public partial class SILFileEngine
    {
        /// <summary>Copies the file into the folder (reached with the path hash), converted to the format if one is given, as FileCopy does.</summary>
        public int FileCopy(string fileId, int destinationFolderId, string pathHash, string format, string keepOrigUploader, bool audit, bool reserved, string reserved2)
        {
            return FileCopy(fileId, destinationFolderId, format, keepOrigUploader, audit, reserved, reserved2);
        }
    }
}
