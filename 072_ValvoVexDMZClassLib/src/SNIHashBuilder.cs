using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.Cryptography;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Tamper-evident audit log hashing. Each log row's hash covers its fields and the previous row's
    /// hash, keyed with a hidden hash key. Per organization the chain's start (first checked record ID
    /// and hash) is kept in a file "ST" in the organization's hash folder, and the last hash in the
    /// loglh table.
    /// The hidden hash key (Ghk) decodes nothing here: every call to it fails plainly.
    /// </summary>
    public class SNIHashBuilder
    {
        private readonly SILGlobals m_globs;
        private readonly StringBuilder m_built = new StringBuilder();
        private string m_lastError = string.Empty;

        public SNIHashBuilder(SILGlobals globs)
        {
            m_globs = globs;
        }

        public string GetLastErrorString() => m_lastError;

        /// <summary>The hidden hash key. Not available in this build: fails plainly.</summary>
        public string Ghk()
        {
            throw new NotSupportedException("SNIHashBuilder.Ghk: the log hash key is hidden and is not decoded");
        }

        /// <summary>Folder holding an organization's hash files.</summary>
        public string GetHDir(string instId)
        {
            return FileUtility.ConcatDirs(SystemSettings.LogsBaseDir, "LogHash", instId);
        }

        private string StartFile(string instId) => FileUtility.ConcatDirs(GetHDir(instId), "ST");

        /// <summary>Reads the chain start of an organization: the first record ID to check and its hash.</summary>
        public bool GetSt(object instId, ref string id, ref string hash)
        {
            string path = StartFile(Convert.ToString(instId, CultureInfo.InvariantCulture));
            try
            {
                string[] parts = File.ReadAllText(path).Trim().Split(new[] { ',' }, 2);
                id = parts[0];
                hash = parts.Length > 1 ? parts[1] : string.Empty;
                return true;
            }
            catch (Exception ex)
            {
                m_lastError = "Unable to read " + path + ": " + ex.Message;
                return false;
            }
        }

        /// <summary>Writes the chain start of an organization.</summary>
        public bool PutSt(object instId, object id, object hash)
        {
            string dir = GetHDir(Convert.ToString(instId, CultureInfo.InvariantCulture));
            try
            {
                Directory.CreateDirectory(dir);
                File.WriteAllText(FileUtility.ConcatDirs(dir, "ST"), SILDBWrap.MakeNonNull(id, "0") + "," + SILDBWrap.MakeNonNull(hash));
                return true;
            }
            catch (Exception ex)
            {
                m_lastError = "Unable to write the hash start of org " + instId + ": " + ex.Message;
                return false;
            }
        }

        /// <summary>Reads the last hash of an organization's chain (loglh).</summary>
        public bool GetLa(object instId, ref string hash)
        {
            string v = m_globs.objWrap.GetValue("SELECT LastHash FROM loglh WHERE InstID=" + m_globs.objWrap.QuoteForSQL(Convert.ToString(instId, CultureInfo.InvariantCulture)), "LastHash");
            if (v == SILDBWrap.ERROR_VALUE)
            {
                m_lastError = "Unable to read loglh: " + m_globs.objWrap.LastError;
                return false;
            }
            hash = v;
            return true;
        }

        /// <summary>
        /// Restarts an organization's chain at its newest log record: the start (ST) points at that
        /// record and, with <paramref name="resetLast"/>, the stored last hash (loglh) becomes its hash.
        /// An organization without log records starts from record 0 with hash "0".
        /// </summary>
        public bool ResetBoth(object instId, bool resetLast)
        {
            string org = Convert.ToString(instId, CultureInfo.InvariantCulture);
            var wrap = m_globs.objWrap;
            var row = wrap.DoReadQueryRow("SELECT ID,Hash FROM log WHERE ID=(SELECT MAX(ID) FROM log WHERE InstID=" + wrap.QuoteForSQL(org) + ")", false);
            string id = row == null ? "0" : row["ID"];
            string hash = row == null || row["Hash"].Length == 0 ? "0" : row["Hash"];
            if (!PutSt(org, id, hash))
                return false;
            if (resetLast)
            {
                var p = new Dictionary<string, object> { { "@i", org }, { "@h", hash } };
                if (!wrap.DoUpdateQuery("DELETE FROM loglh WHERE InstID=@i", p) || !wrap.DoUpdateQuery("INSERT INTO loglh (InstID,LastHash) VALUES (@i,@h)", p))
                {
                    m_lastError = "Unable to reset loglh for org " + org + ": " + wrap.LastError;
                    return false;
                }
            }
            return true;
        }

        /// <summary>Restarts the chains of every organization.</summary>
        public bool ResetAll()
        {
            foreach (string org in m_globs.objWrap.GetList("SELECT ID FROM institutions"))
                if (!ResetBoth(org, true))
                    return false;
            return true;
        }

        #region Building the hashed text

        public void ClearHashString() => m_built.Clear();

        public string BuiltString() => m_built.ToString();

        public void AddField(string name, object value)
        {
            m_built.Append(name).Append('=').Append(SILDBWrap.MakeNonNull(value)).Append(';');
        }

        public void AddLogFields(object logTime, object action, object instId, object username, object folderId,
            object folderPath, object fileId, object fileName, object targetId, object targetName, object ipAddress,
            object errorNum, object parm1, object parm2, object parm3, object parm4, object message, object xferSize,
            object agentBrand, object agentVersion, object resilNode, object duration, object cert,
            object virtualFolderId, object virtualFolderPath, object cscanName, object interfaceType)
        {
            AddField("logtime", logTime); AddField("action", action); AddField("instid", instId);
            AddField("username", username); AddField("folderid", folderId); AddField("folderpath", folderPath);
            AddField("fileid", fileId); AddField("filename", fileName); AddField("targetid", targetId);
            AddField("targetname", targetName); AddField("ipaddress", ipAddress); AddField("error", errorNum);
            AddField("parm1", parm1); AddField("parm2", parm2); AddField("parm3", parm3); AddField("parm4", parm4);
            AddField("message", message); AddField("xfersize", xferSize); AddField("agentbrand", agentBrand);
            AddField("agentversion", agentVersion); AddField("resilnode", resilNode); AddField("duration", duration);
            AddField("cert", cert); AddField("virtualfolderid", virtualFolderId); AddField("virtualfolderpath", virtualFolderPath);
            AddField("cscanname", cscanName); AddField("interfacetype", interfaceType);
        }

        /// <summary>Keyed hash (HMAC-SHA1, hex) of the built text.</summary>
        public string CalcHashHex(string key)
        {
            return ValvoVex.DMZ.Core.Cryptography.Hashing.ComputeHmacSHA1HashString(m_built.ToString(), key);
        }

        /// <summary>A duration as it is hashed: seconds with three decimals.</summary>
        public static string DurationToString(object duration)
        {
            double d = duration == null || duration is DBNull ? 0 : Convert.ToDouble(duration, CultureInfo.InvariantCulture);
            return d.ToString("0.000", CultureInfo.InvariantCulture);
        }

        #endregion
    }
}
