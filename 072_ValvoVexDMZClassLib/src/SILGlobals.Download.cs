using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Web;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>What download.aspx (and DownloadFile.aspx) take from the globals.</summary>
    public partial class SILGlobals
    {
        /// <summary>Whether arguments may travel in plain query strings (registry AllowInsecureQueryStrings "1").</summary>
        public bool AllowInsecureQueryStrings => Core.RegUtility.GetSILRegValueDef("AllowInsecureQueryStrings", "0") == "1";

        /// <summary>"1" when the caller asks for the file without the attachment disposition (request value NoAttach), else "0".</summary>
        public string NoAttch => MyRequest?["NoAttach"] == "1" ? "1" : "0";

        /// <summary>
        /// The URL as it may be sent: unchanged unless the settings ask for encrypted query strings
        /// (registry EncryptQueryStrings "1"), whose key the code keeps to itself: then this fails plainly.
        /// </summary>
        public string MakeEncryptedURLIfNec(string url)
        {
            if (Core.RegUtility.GetSILRegValueDef("EncryptQueryStrings", "0") != "1")
                return url;
            throw new NotSupportedException("The key of encrypted query strings is not available here");
        }
    }

    public partial class SILHttpSessionWrapper
    {
        /// <summary>Minutes a session lasts while a long transfer runs (registry SessionTimeoutLong, 240 when unset).</summary>
        private static int LongTimeout => Core.RegUtility.GetSILRegIntValue("SessionTimeoutLong", 240);

        /// <summary>Minutes a session lasts normally (registry SessionTimeout, 20 when unset).</summary>
        private static int StandardTimeout => Core.RegUtility.GetSILRegIntValue("SessionTimeout", 20);

        public void SetSessionTimeoutToLong()
        {
            if (Session != null)
                Session.Timeout = LongTimeout;
        }

        public void SetSessionTimeoutToStandard()
        {
            if (Session != null)
                Session.Timeout = StandardTimeout;
        }

        public bool IsSessionTimeoutLong => Session != null && Session.Timeout == LongTimeout && LongTimeout != StandardTimeout;
    }

    public partial class SILUtility
    {
        /// <summary>
        /// Splits a list of selected items ("file:ID" / "folder:ID", or plain file IDs, separated by
        /// commas or semicolons) into file IDs and folder IDs.
        /// </summary>
        public void MakeFileFolderArrayLists(string items, ref ArrayList files, ref ArrayList folders)
        {
            files = new ArrayList();
            folders = new ArrayList();
            foreach (string raw in (items ?? string.Empty).Split(new[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries))
            {
                string item = raw.Trim();
                if (item.StartsWith("folder:", StringComparison.OrdinalIgnoreCase))
                    folders.Add(item.Substring(7));
                else if (item.StartsWith("file:", StringComparison.OrdinalIgnoreCase))
                    files.Add(item.Substring(5));
                else if (IsValidFileID(item))
                    files.Add(item);
            }
        }

        /// <summary>A file ID is a number (as FileMakeNewID makes them).</summary>
        public bool IsValidFileID(string fileId) => !string.IsNullOrEmpty(fileId) && Regex.IsMatch(fileId, "^[0-9]{1,20}$");

        /// <summary>The file name as a URL path part (each character escaped that a URL cannot carry as it is).</summary>
        public string CleanForURL(string name) => Uri.EscapeDataString(name ?? string.Empty);

        /// <summary>Whether the value equals one of the items (as text).</summary>
        public static bool InList(object value, object first, params object[] more)
        {
            return InList(value, new[] { first }.Concat(more ?? new object[0]).ToArray());
        }
    }

    public partial class SILFolder
    {
        /// <summary>The folder that holds the file, or null when there is no such file.</summary>
        public static SILFolder FromFileID(SILDBWrap wrap, string fileId)
        {
            string folderId = wrap.GetValue("SELECT FolderID FROM files WHERE ID=" + wrap.QuoteForSQL(fileId ?? string.Empty), "FolderID");
            return folderId == string.Empty || folderId == SILDBWrap.ERROR_VALUE ? null : FromID(wrap, folderId);
        }
    }

    public partial class SILFileEngine
    {
        /// <summary>Whether the file lies in the folder (or in the folder a virtual folder shows).</summary>
        public bool FileIsInFolder(string fileId, SILFolder folder)
        {
            if (folder == null)
                return false;
            string folderId = FileGetField(fileId, "FolderID", 0);
            return folderId == folder.ID.ToString(CultureInfo.InvariantCulture) || (folder.IsVirtual() && folderId == folder.LinkID.ToString(CultureInfo.InvariantCulture));
        }
    }

    public partial class SILFile
    {
        /// <summary>Reads this object again from the file with this ID; false when there is none.</summary>
        public bool RepopGivenFile(SILGlobals globs, string fileId)
        {
            SILFile f = FromID(globs, fileId);
            if (f == null)
                return false;
            foreach (var prop in typeof(SILFile).GetProperties())
                if (prop.CanWrite)
                    prop.SetValue(this, prop.GetValue(f));
            return true;
        }
    }

    public partial class SILCurrentUser
    {
        /// <summary>Whether the file belongs to the user's organization.</summary>
        public bool InSameInst(SILFile file) => file != null && file.OrgID == InstID.ToString(CultureInfo.InvariantCulture);

        /// <summary>Whether the user sees another user's messages as an administrator (may act for that user, not being it).</summary>
        public bool HasAdminMsgAccessToUser(string username, bool reserved)
        {
            return !string.Equals(username, Username, StringComparison.OrdinalIgnoreCase) && IsOrgAdminOrHigher() && MayXUser(username, InstID, "viewmsgs", 10);
        }
    }

    public partial class SILUserEngine
    {
        /// <summary>The full name of the user (users.RealName), or its login name when it has none; "" for no such user.</summary>
        public string UserGetName(string username, bool reserved)
        {
            DataRow r = Row("SELECT RealName, LoginName FROM users WHERE Username=@u", P("@u", username ?? string.Empty));
            if (r == null)
                return string.Empty;
            return S(r, "RealName") != string.Empty ? S(r, "RealName") : S(r, "LoginName");
        }
    }

    public partial class SILDebug
    {
        /// <summary>The text of a debug log file of the log folder (a bare file name); "" when there is none.</summary>
        public string ReadDebugLog(string fileName)
        {
            string path = FileUtility.ConcatDirs(new[] { SystemSettings.NonWebRoot, "Logs", Path.GetFileName(fileName ?? string.Empty) });
            return File.Exists(path) ? File.ReadAllText(path) : string.Empty;
        }
    }

    public partial class SILEngine
    {
        /// <summary>An audit entry of the current user without a folder or file (the short form of LogAuditLong).</summary>
        public void LogAuditShort(Enum action, string target, string targetName, string r1, string r2, string r3, string r4, string r5, string r6, string errorNumber)
        {
            int.TryParse(errorNumber, NumberStyles.Integer, CultureInfo.InvariantCulture, out int err);
            LogAuditLong(action, m_globs.objUser.InstID, m_globs.objUser.Username, 0, string.Empty, 0, string.Empty, target ?? string.Empty, targetName ?? string.Empty,
                m_globs.objUser.IPAddress, err);
        }
    }
}
