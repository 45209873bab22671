/*
 * Builds paths under a base directory and rejects any result that resolves outside it, and checks
 * whether a path's root is a local drive. It also records stores and deletions of files under the
 * web root. The audit entry points work out the file's directory relative to
 * SystemSettings.WebRoot. Stores copy the file into the matching location under SyncWWWPath first.
 * Both then write a row to the wwwfileaudit table through the primary database connection.
 */
using System;
using System.IO;

namespace ValvoVex.DMZ.Core
{

    public static class FileUtility
    {

        public static string ConcatDirs(params string[] Dirs)
        {
            if (Dirs.Length == 0)
            {
                return String.Empty;
            }
            if (Dirs.Length == 1)
            {
                // A single argument is returned as given, without the resolution and containment
                // check below.
                return Dirs[0];
            }
            var combined = Dirs[0];
            var part = String.Empty;
            for (int i = 1; i < Dirs.Length; i++)
            {
                part = Dirs[i];
                // One leading separator is removed so Path.Combine treats the part as relative
                // instead of discarding everything combined so far.
                if (part.StartsWith(Path.DirectorySeparatorChar.ToString()) || part.StartsWith(Path.AltDirectorySeparatorChar.ToString()))
                {
                    part = part.Substring(1);
                }
                combined = Path.Combine(combined, part);
            }
            try
            {
                // FullName resolves ".." segments, so the check below compares the path as it
                // actually resolves. For example, "C:\web" plus "..\conf" resolves to "C:\conf"
                // and becomes "BadPath!". "C:\web2\x" fails too, because the character after the
                // "C:\web" prefix is not a separator. The comparison is ordinal, so Dirs[0] must
                // already be in the same full, normalized form.
                var fi = new FileInfo(combined);
                var tpath = fi.FullName;
                if (tpath.Length < Dirs[0].Length || tpath.Substring(0, Dirs[0].Length) != Dirs[0]
                    || (tpath.Length > Dirs[0].Length && !Dirs[0].EndsWith(Path.DirectorySeparatorChar.ToString()) && tpath[Dirs[0].Length] != Path.DirectorySeparatorChar))
                {
                    tpath = "BadPath!";
                }
                return tpath;
            }
            catch (Exception)
            {
                // Invalid path characters or other FileInfo failures produce the same sentinel
                // string instead of an exception, so callers must compare against "BadPath!".
                return "BadPath!";
            }
        }

        public static bool IsLocal(string Path)
        {
            if (Path == null)
            {
                return false;
            }
            // Roots are compared case-insensitively against the drive list. A relative path has an
            // empty root, and a UNC root never matches a drive name, so both give false.
            var pathroot = System.IO.Path.GetPathRoot(Path).ToLower();
            foreach (var drvname in System.IO.Directory.GetLogicalDrives())
            {
                if(drvname.ToLower()==pathroot)
                {
                    return true;
                }
            }
            return false;
        }

        public static void AuditWWWDelete(string filename)
        {
            var fi = new FileInfo(filename);
            if(!fi.DirectoryName.StartsWith(SystemSettings.WebRoot))
            {
                LogUtility.Log(LogLev.Warning, "ValvoVexTech.Utility:AuditWWWDelete attempt to audit www file delete on non web file: " + filename);
                return;
            }
            // The +1 skips the separator after WebRoot. With WebRoot "C:\web", file
            // "C:\web\img\a.png" gives path "img", and a file directly in the root gives an empty
            // path.
            string path = fi.DirectoryName.Length > SystemSettings.WebRoot.Length ? fi.DirectoryName.Substring(SystemSettings.WebRoot.Length + 1) : String.Empty;
            AuditWWWFiles(path, fi.Name, "DELETE");
        }

        public static void AuditWWWStore(string filename)
        {
            var fi = new System.IO.FileInfo(filename);
            if (!fi.DirectoryName.StartsWith(SystemSettings.WebRoot))
            {
                LogUtility.Log(LogLev.Warning, "ValvoVexTech.Utility:AuditWWWStore attempt to audit www file store on non web file: " + filename);
                return;
            }
            string path = fi.DirectoryName.Length > SystemSettings.WebRoot.Length ? fi.DirectoryName.Substring(SystemSettings.WebRoot.Length + 1) : String.Empty;
            string insyncpath = ConcatDirs(SystemSettings.SyncWWWPath,path);
            string insyncfile = ConcatDirs(insyncpath,fi.Name);
            // The target directory must exist before File.Copy runs; the copy overwrites any
            // earlier synced version and happens before the audit row is written.
            Directory.CreateDirectory(insyncpath);
            System.IO.File.Copy(filename,insyncfile,true);
            AuditWWWFiles(path, fi.Name, "STORE");
        }

        private static void AuditWWWFiles(string path, string name, string Operation)
        {
            var dbConn = DbConn.PrimaryConn;
            // Without an open primary connection the audit is skipped silently, with no log entry.
            if (dbConn == null || !dbConn.IsOpen)
            {
                return;
            }
            // Text values go through EscapeValue before being placed inside quotes. NodeID is
            // inserted unquoted, and the stamp comes from the database's CURRENT_TIMESTAMP.
            path = dbConn.EscapeValue(path);
            name = dbConn.EscapeValue(name);
            Operation = dbConn.EscapeValue(Operation);
            var nodeid = SystemSettings.NodeID.ToString();
            string auditSql = String.Format(
                @"INSERT INTO wwwfileaudit (FilePath, FileName, AuditOperation, Stamp, NodeID) VALUES ('{0}','{1}','{2}',CURRENT_TIMESTAMP,{3})",
                path,
                name,
                Operation,
                nodeid
                );
            // A failed insert is only logged as a warning; the caller is not told, and a STORE
            // copy already made stays in place.
            if (!dbConn.DoExec(auditSql, null))
            {
                LogUtility.Log(LogLev.Warning, "ValvoVexTech.Utility:AuditWWWFiles could not write to the database, this could result in configuration sync issues: " + Operation + " " + path + " - " + name);
                return;
            }
        }
    }

}
