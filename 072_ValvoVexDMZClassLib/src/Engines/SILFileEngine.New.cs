using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>File transactions of the machine interface: new files of the user, files uploaded since a time, comments.</summary>
    public partial class SILFileEngine
    {
        /// <summary>The files (not deleted) of the user's organization in folders the user may list; administrators see all.</summary>
        private string ListableFrom(Dictionary<string, object> parms)
        {
            parms["@me"] = User.Username;
            parms["@inst"] = User.InstID;
            string from = "FROM files LEFT JOIN users ON users.Username=files.UploadUsername LEFT JOIN folders ON folders.ID=files.FolderID WHERE files.Deleted=0 AND files.InstID=@inst";
            if (User.Permission < (int)UserPermissionType.Admin)
                from += " AND (folders.Owner=@me OR EXISTS (SELECT 1 FROM folderperms WHERE folderperms.ID=files.FolderID AND folderperms.Username=@me AND (folderperms.Permission & " + (1L << 22) + ")<>0))";
            return from;
        }

        /// <summary>How many files the user may list are new to the user (newfiles rows).</summary>
        public long FileCountNew()
        {
            Engine.ClearError();
            var parms = new Dictionary<string, object>();
            return Count("SELECT COUNT(*) " + ListableFrom(parms) +
                         " AND EXISTS (SELECT 1 FROM newfiles WHERE newfiles.FileID=files.ID AND newfiles.Username=@me)", parms);
        }

        /// <summary>The files the user may list that were uploaded at or after the given time, as &lt;File&gt; elements (oldest first).</summary>
        public string FileListNewSince(DateTime since) => FileListNewSince(since, 0);

        /// <summary>As FileListNewSince, only in folders of the given type when one (not 0) is given.</summary>
        internal string FileListNewSince(DateTime since, int folderType)
        {
            Engine.ClearError();
            var parms = new Dictionary<string, object> { { "@since", since.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) }, { "@type", folderType } };
            DataTable t = Rows("SELECT files.*, users.RealName AS UploadUserRealname, folders.FolderPath, " +
                               "(SELECT COUNT(*) FROM newfiles WHERE newfiles.FileID=files.ID AND newfiles.Username=@me) AS IsNew " +
                               ListableFrom(parms) + " AND files.UploadStamp>=@since" + (folderType != 0 ? " AND folders.FolderType=@type" : string.Empty) +
                               " ORDER BY files.UploadStamp, files.ID", parms);
            return t == null ? string.Empty : string.Concat(t.Rows.Cast<DataRow>().Select(r => FileXml(SILFile.FromRow(r, S(r, "FolderPath")))));
        }

        /// <summary>
        /// Adds the comment to the file's upload comment (on a line of its own after what is there);
        /// the user needs the right to write files in its folder. "True" or "False".
        /// </summary>
        public string FileAddComment(string fileId, string comment, bool audit)
        {
            Engine.ClearError();
            DataRow r = FileRow(fileId, "writefiles");
            if (r == null)
                return bool.FalseString;
            string old = S(r, "UploadComment");
            string text = old.Length == 0 ? comment ?? string.Empty : old + "\r\n" + comment;
            return Exec("UPDATE files SET UploadComment=@c WHERE ID=@id", P("@c", text, "@id", L(r, "ID"))) ? bool.TrueString : bool.FalseString;
        }
    }
}
