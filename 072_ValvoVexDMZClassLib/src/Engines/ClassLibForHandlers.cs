using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.Win32;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>The message catalogue as the request handlers take it (objI11N).</summary>
    public abstract class SILGetMsg : ISILGetMsg
    {
        public string GetMsg(int msgNum) => ((ISILGetMsg)this).GetMsg(msgNum);

        public string GetMsg(int msgNum, string sArg1) => ((ISILGetMsg)this).GetMsg(msgNum, sArg1);

        public string GetMsg(int msgNum, string sArg1, string sArg2) => ((ISILGetMsg)this).GetMsg(msgNum, sArg1, sArg2);
    }

    public partial class SILI11N : SILGetMsg
    {
    }

    /// <summary>Settings of one content scanner (antivirus or DLP over ICAP), from the registry.</summary>
    public class CScanSettings
    {
        /// <summary>The scanner's number in the settings (registry CScanAVID / CScanDLPID).</summary>
        public int ID { get; set; }
        public bool Enabled { get; set; }
        public string CSName { get; set; } = string.Empty;
        public int CSType { get; set; }
        public string ServerURL { get; set; } = string.Empty;
        public int ConnTimeoutSecs { get; set; } = 30;
        public int SendTimeoutSecs { get; set; } = 60;
        public int RecvTimeoutSecs { get; set; } = 60;
        public int MaxAttempts { get; set; } = 1;
        public int MaxFileMB { get; set; }
        public bool Allow204 { get; set; } = true;
    }

    public partial class SILGlobals
    {
        /// <summary>Brand and version of the client agent of the current request.</summary>
        public string AgentBrand { get; set; } = string.Empty;

        public string AgentVersion { get; set; } = string.Empty;

        /// <summary>
        /// The antivirus (or, with <paramref name="dlp"/>, the DLP) scanner settings, from the
        /// registry values CScanAV* / CScanDLP*.
        /// </summary>
        public static CScanSettings GetCScanSettings(SILEngine sysEngine, bool reserved, bool dlp)
        {
            string p = dlp ? "CScanDLP" : "CScanAV";
            return new CScanSettings
            {
                ID = RegUtility.GetSILRegIntValue(p + "ID", 0),
                Enabled = RegUtility.GetSILRegIntValue(p + "Enabled", 0) != 0,
                CSName = RegUtility.GetSILRegValueDef(p + "Name", string.Empty),
                CSType = RegUtility.GetSILRegIntValue(p + "Type", 0),
                ServerURL = RegUtility.GetSILRegValueDef(p + "ServerURL", string.Empty),
                ConnTimeoutSecs = RegUtility.GetSILRegIntValue(p + "ConnTimeoutSecs", 30),
                SendTimeoutSecs = RegUtility.GetSILRegIntValue(p + "SendTimeoutSecs", 60),
                RecvTimeoutSecs = RegUtility.GetSILRegIntValue(p + "RecvTimeoutSecs", 60),
                MaxAttempts = RegUtility.GetSILRegIntValue(p + "MaxAttempts", 1),
                MaxFileMB = RegUtility.GetSILRegIntValue(p + "MaxFileMB", 0),
                Allow204 = RegUtility.GetSILRegIntValue(p + "Allow204", 1) != 0,
            };
        }
    }

    public partial class SILUtility
    {
        /// <summary>A LIKE term matching the text anywhere in the column, for the engine of the connection.</summary>
        public string BuildLikeForSQL(string column, string match, bool escapeColumnName = true, bool escapeAndConvert = true, bool quote = true, bool notLike = false)
        {
            return m_globs.objWrap.Connection.BuildLikeForSQL(column, match, escapeColumnName, escapeAndConvert, quote, notLike);
        }

        /// <summary>A value encrypted with the current organization's key, as stored in encrypted columns.</summary>
        public string DBFieldEncrypt(string value) => DBFieldEncryptByOrg(value, m_globs.objUser.InstID);

        /// <summary>
        /// Whether the licence allows the feature. The licence (registry LicenseType 1 = key,
        /// 2 = file) is checked through its decoder; without a valid licence the answer is no.
        /// </summary>
        public bool FeatureIsValid(int feature)
        {
            int limit = 0, daysLeft = 0;
            int type = RegUtility.GetSILRegIntValue("LicenseType", 1);
            if (type == 2)
            {
                var file = new LicenseFileDecoder();
                return file.LoadFile(RegUtility.GetSILRegValueDef("LicenseFile", string.Empty)) == 0 && file.CheckFeature(feature, ref limit, ref daysLeft) == 0;
            }
            var key = new LicenseKeyDecoder();
            return key.LoadKey(RegUtility.GetSILRegValueDef("LicenseKey", string.Empty), 0) == 0 && key.CheckFeature(feature, ref limit, ref daysLeft) == 0;
        }

        /// <summary>An organization key passphrase: at least 12 characters with upper and lower case letters, a digit and another character.</summary>
        public bool IsStrongPassphrase(string passphrase)
        {
            if (string.IsNullOrEmpty(passphrase) || passphrase.Length < 12)
                return false;
            return passphrase.Any(char.IsUpper) && passphrase.Any(char.IsLower) && passphrase.Any(char.IsDigit) && passphrase.Any(c => !char.IsLetterOrDigit(c));
        }

        private static readonly char[] BadFilenameChars = { '/', '\\', ':', '*', '?', '"', '<', '>', '|' };

        /// <summary>A file name without path separators, wildcards or control characters, not "." or "..".</summary>
        public bool IsValidFilename(string name) => IsValidFileName(name);

        public static bool IsValidFileName(string name)
        {
            if (string.IsNullOrWhiteSpace(name) || name == "." || name == ".." || name.Length > 255)
                return false;
            return name.IndexOfAny(BadFilenameChars) < 0 && !name.Any(char.IsControl);
        }

        private static readonly Regex EmailPattern = new Regex(@"^[^@\s,;]+@[^@\s,;]+\.[^@\s,;]+$", RegexOptions.Compiled);

        public static bool isValidEmail(string email) => isValidEmail(email, false);

        /// <summary>One e-mail address (or, when <paramref name="allowList"/> is false... the same: one address).</summary>
        public static bool isValidEmail(string email, bool allowList)
        {
            return !string.IsNullOrEmpty(email) && EmailPattern.IsMatch(email.Trim());
        }

        public static string MakeDelimString(string delim, params string[] values) => string.Join(delim, values);

        /// <summary>The folder part of a path ("/a/b/c.txt" gives "/a/b").</summary>
        public static string GetParentFolder(string path)
        {
            if (string.IsNullOrEmpty(path))
                return string.Empty;
            int i = path.TrimEnd('/').LastIndexOf('/');
            return i <= 0 ? "/" : path.Substring(0, i);
        }
    }

    /// <summary>Paging values of the package lists of the web pages.</summary>
    public static class SILUserUtil
    {
        /// <summary>The package list page shown first.</summary>
        public static int CurrPackagePage => 1;
    }

    public partial class SQLBasicBuilder
    {
        /// <summary>A builder without a table, for SelectUnionAllQuery.</summary>
        public SQLBasicBuilder(IQueryFormatter formatter, IRecordsetFactory factory) : this(formatter, factory, string.Empty)
        {
        }

        public SQLBasicBuilder(SILDBWrap wrap) : this(wrap.Connection, wrap.Connection, string.Empty)
        {
        }

        public SQLBasicBuilder(IQueryFormatter formatter, IRecordsetFactory factory, SqlTable table) : this(formatter, factory, table.GetTableNameAttribute())
        {
        }

        /// <summary>With Paging, SelectUnionAllQuery returns page PageNumber of Limit rows and counts all rows in CachedCount.</summary>
        public bool Paging { get; set; }

        public int PageNumber { get; set; } = 1;

        public long CachedCount { get; private set; }

        public SQLBasicBuilder AddAliasColumnToSelect(string table, string column, string alias)
        {
            m_select.Add(Col(table, column) + " AS " + m_formatter.FormatName(alias));
            return this;
        }

        public SQLBasicBuilder AddColumnToSelect(SqlTable table, string column) => AddColumnToSelect(table.GetTableNameAttribute(), column);

        public SQLBasicBuilder AddInnerJoin(SqlTable table, string onClause) => AddInnerJoin(table.GetTableNameAttribute(), onClause);

        public SQLBasicBuilder AddAndColumnEqualsToWhere<T>(SqlTable table, string column, T value) =>
            AddAndColumnEqualsToWhere(Col(table.GetTableNameAttribute(), column), value, false);

        /// <summary>A WHERE term made from SQL pieces: numbers and SQL text put into the format as they are.</summary>
        public SQLBasicBuilder AddAndToWhere(string format, params object[] args) =>
            AddAndToWhere(string.Format(CultureInfo.InvariantCulture, format, args));

        /// <summary>
        /// Runs the queries joined by UNION ALL, with this builder's WHERE terms and ORDER BY on
        /// the union, and its page when Paging is on.
        /// </summary>
        public IRecordset SelectUnionAllQuery(params string[] queries)
        {
            string union = "SELECT * FROM (" + string.Join(" UNION ALL ", queries) + ") AS unionall";
            if (m_where.Length > 0)
                union += " WHERE " + m_where;
            string order = string.Join(",", m_orderBy);
            string sql;
            if (Paging && Limit > 0)
            {
                using (IRecordset count = m_factory.GetRecordset("SELECT COUNT(*) FROM (" + union + ") AS unioncount", m_parameters, true, out string cerror, m_allowReadOnly))
                {
                    if (!string.IsNullOrEmpty(cerror))
                        throw new SILException(cerror);
                    CachedCount = Convert.ToInt64(count.Fields[0].Value, CultureInfo.InvariantCulture);
                }
                sql = m_formatter.ResultPage(union, order, Math.Max(0, PageNumber - 1) * Limit, Limit);
            }
            else
                sql = order.Length > 0 ? union + " ORDER BY " + order : union;
            IRecordset rs = m_factory.GetRecordset(sql, m_parameters, true, out string error, m_allowReadOnly);
            if (!string.IsNullOrEmpty(error))
                throw new SILException(error);
            return rs;
        }

        /// <summary>The first column of the first row, or null when there is no row.</summary>
        public string SelectQueryValue()
        {
            using (IRecordset rs = SelectQuery())
                return rs.EOF ? null : SILDBWrap.MakeNonNull(rs.Fields[0].Value);
        }

        /// <summary>The first row as column name to text, or null when there is no row.</summary>
        public SILDictionary<string, string> SelectQueryRow()
        {
            using (IRecordset rs = SelectQuery())
            {
                if (rs.EOF)
                    return null;
                var row = new SILDictionary<string, string>(string.Empty);
                for (int i = 0; i < rs.Fields.Count; i++)
                    row[rs.Fields[i].Name] = SILDBWrap.MakeNonNull(rs.Fields[i].Value);
                return row;
            }
        }
    }

    public partial class SqlUpdateBuilder
    {
        /// <summary>An UPDATE run on the connection given as formatter and executer.</summary>
        public SqlUpdateBuilder(IQueryFormatter formatter, IQueryExecuter executer, SqlTable table)
            : base(new SILDBWrap(null) { Connection = (DbConn)executer }, table.GetTableNameAttribute())
        {
        }

        /// <summary>Gives a value to a parameter the WHERE text names.</summary>
        public SqlUpdateBuilder WithParameter(string name, object value)
        {
            m_parameters[m_wrap.Connection.FormatParameterName(name)] = value ?? DBNull.Value;
            return this;
        }
    }

    public partial class DMLRecord
    {
        public DMLRecord(SILGlobals globs, SqlTable table) : this(globs, table.GetTableNameAttribute())
        {
        }

        public void AddColumn(string column, object value, bool quote) => AddColumn(column, value);

        /// <summary>Updates the row whose key column has the value with the columns added.</summary>
        public bool DoUpdate(string keyColumn, object keyValue, bool reserved)
        {
            var wrap = m_globs.objWrap;
            var parameters = new Dictionary<string, object>();
            var sets = new List<string>();
            foreach (string column in m_values.Keys)
            {
                string name = "@u" + parameters.Count;
                parameters[name] = m_values[column];
                sets.Add(wrap.EscapeName(column) + "=" + name);
            }
            parameters["@key"] = keyValue ?? DBNull.Value;
            return wrap.DoUpdateQuery("UPDATE " + m_table + " SET " + string.Join(",", sets) + " WHERE " + wrap.EscapeName(keyColumn) + "=@key", parameters);
        }
    }
}

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>The stored 0/1 flags as booleans.</summary>
    public static class IntFlagExtensions
    {
        public static bool IntToBool(this int value) => SILUtility.IntToBool(value);
    }

    /// <summary>Sort fields of the collections the engines page.</summary>
    public static class CollectionSortFields
    {
        public const string SendStamp = "SendStamp";
        public const string Name = "Name";
    }
}
