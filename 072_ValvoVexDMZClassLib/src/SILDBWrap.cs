using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Text;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// The programs' database wrapper: read, update and insert queries, value lookups, SQL text helpers
    /// and named locks, over Core's DbConn.
    /// </summary>
    public partial class SILDBWrap
    {
        /// <summary>Value read from a failed GetValue.</summary>
        public const string ERROR_VALUE = "*ERROR*";

        /// <summary>Username recorded for anonymous web posts.</summary>
        public const string WebPostAnonUserIDValue = "anonymous";

        private const int RESULT_OK = 40;
        private const int RESULT_FATAL = 10;

        private readonly SILGlobals m_globs;

        public SILDBWrap(SILGlobals globs)
        {
            m_globs = globs;
        }

        /// <summary>The open connection (Core DbConn).</summary>
        public DbConn Connection { get; set; }

        /// <summary>Rows changed by the last DoUpdateQuery.</summary>
        public int LastUpdateAffectedRows => Connection == null ? -1 : Connection.LastUpdateAffectedRows;

        /// <summary>Text of the last error met by a query.</summary>
        public string LastError { get; private set; } = string.Empty;

        /// <summary>The database server's version string.</summary>
        public string DbVer => Connection == null ? string.Empty : Connection.ReadValue(Connection.Engine == SIDBEngine.SQLServer ? "SELECT @@VERSION" : "SELECT VERSION()");

        private void LogError(string msg)
        {
            LastError = msg;
            m_globs?.objDebug?.Log(LogLev.Error, msg);
        }

        #region Connection

        /// <summary>
        /// Opens the database named by the DSN with the settings from the registry. An exclusive
        /// connection is opened outside the connection pool (the settings' OptionN). An empty DSN
        /// names the globals' DSN, or the registry's DSN when they hold none, and comes back set to it.
        /// </summary>
        public bool OpenConn(ref string dsn, bool exclusive)
        {
            CloseConn();
            if (string.IsNullOrEmpty(dsn))
                dsn = string.IsNullOrEmpty(m_globs?.TheDSN) ? RegUtility.GetSILRegValueDef("DSN", string.Empty) : m_globs.TheDSN;
            SILDictionary<string, string> settings = SystemSettings.DatabaseSettings(string.IsNullOrEmpty(dsn) ? null : dsn, null);
            if (settings == null)
            {
                LogError("SILDBWrap.OpenConn: no database settings for DSN '" + dsn + "'");
                return false;
            }
            var conn = new DbConn(settings);
            bool ok;
            string reason = string.Empty;
            if (exclusive)
                ok = conn.ConnectNonPool();
            else
                ok = conn.Connect(out reason);
            if (!ok)
            {
                LogError("SILDBWrap.OpenConn: could not connect to '" + dsn + "' " + reason);
                return false;
            }
            Connection = conn;
            return true;
        }

        /// <summary>Opens the database named by the globals' DSN.</summary>
        public bool OpenConn(bool exclusive)
        {
            string dsn = m_globs?.TheDSN;
            return OpenConn(ref dsn, exclusive);
        }

        public void CloseConn()
        {
            if (Connection != null)
            {
                Connection.Disconnect();
                Connection = null;
            }
        }

        #endregion

        #region Queries

        /// <summary>
        /// Runs a SELECT into a recordset. With earlyRecordCount (the default) the rows are read at once
        /// and the connection is free for updates while the caller walks them; otherwise a reader is
        /// kept open until the last row (for long read-only walks).
        /// </summary>
        public bool DoReadQuery(string sql, ref ADORecordset rs, bool earlyRecordCount = true, bool logErrors = true)
        {
            if (Connection == null)
            {
                if (logErrors) LogError("SILDBWrap.DoReadQuery: no connection");
                return false;
            }
            string reason;
            try
            {
                rs = new ADORecordset(Connection);
                rs.Open(sql, out reason, earlyRecordCount);
            }
            catch (Exception ex)
            {
                reason = ex.Message;
            }
            if (!string.IsNullOrEmpty(reason))
            {
                if (logErrors) LogError("SILDBWrap.DoReadQuery: " + reason + " SQL: " + sql);
                return false;
            }
            return true;
        }

        /// <summary>The first row of a SELECT as column name to text, or null when there is no row.</summary>
        public SILDictionary<string, string> DoReadQueryRow(string sql, bool logErrors = true)
        {
            ADORecordset rs = null;
            if (!DoReadQuery(sql, ref rs, true, logErrors) || rs.EOF)
                return null;
            var row = new SILDictionary<string, string>(string.Empty);
            foreach (DataColumn col in rs.DT.Columns)
                row[col.ColumnName] = MakeNonNull(rs.DT.Rows[0][col]);
            rs.CleanUp();
            return row;
        }

        /// <summary>
        /// Runs a two-column SELECT and returns it as a dictionary of first column to second column.
        /// </summary>
        public SILDictionary<string, string> DoVertDictQuery(string sql, string defaultValue = "")
        {
            var result = new SILDictionary<string, string>(defaultValue);
            ADORecordset rs = null;
            if (!DoReadQuery(sql, ref rs, true))
                return result;
            foreach (DataRow row in rs.DT.Rows)
                result[MakeNonNull(row[0])] = rs.DT.Columns.Count > 1 ? MakeNonNull(row[1]) : string.Empty;
            return result;
        }

        /// <summary>Runs an UPDATE/INSERT/DELETE (or any statement without rows).</summary>
        public bool DoUpdateQuery(string sql, Dictionary<string, object> parameters = null)
        {
            if (Connection == null)
            {
                LogError("SILDBWrap.DoUpdateQuery: no connection");
                return false;
            }
            if (!Connection.DoExec(sql, parameters, out string reason))
            {
                LogError("SILDBWrap.DoUpdateQuery: " + reason + " SQL: " + sql);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Inserts one row. Values of <paramref name="values"/> are passed as parameters; values of
        /// <paramref name="valuesNoQuotes"/> are SQL expressions put in as they are.
        /// Returns 40 on success, 10 on failure.
        /// </summary>
        public int DoInsertQuery(ref string table, ref SILDictionary<string, string> values, ref SILDictionary<string, string> valuesNoQuotes, bool ignoreDuplicates = false)
        {
            var cols = new List<string>();
            var vals = new List<string>();
            var parameters = new Dictionary<string, object>();
            int n = 0;
            if (values != null)
            {
                foreach (var key in values.Keys)
                {
                    string pname = "@p" + n++;
                    cols.Add(EscapeName(key));
                    vals.Add(pname);
                    parameters[pname] = (object)values[key] ?? DBNull.Value;
                }
            }
            if (valuesNoQuotes != null)
            {
                foreach (var key in valuesNoQuotes.Keys)
                {
                    cols.Add(EscapeName(key));
                    vals.Add(valuesNoQuotes[key]);
                }
            }
            string verb = ignoreDuplicates && Connection != null && Connection.Engine == SIDBEngine.MySQL ? "INSERT IGNORE INTO " : "INSERT INTO ";
            string sql = verb + table + " (" + string.Join(",", cols) + ") VALUES (" + string.Join(",", vals) + ")";
            return DoUpdateQuery(sql, parameters) ? RESULT_OK : RESULT_FATAL;
        }

        /// <summary>
        /// The named field of the first row, "" when there is no row, "*ERROR*" when the query fails.
        /// An empty field name takes the first column.
        /// </summary>
        public string GetValue(string sql, string field, bool logErrors = true)
        {
            ADORecordset rs = null;
            if (!DoReadQuery(sql, ref rs, true, logErrors))
                return ERROR_VALUE;
            if (rs.EOF)
                return string.Empty;
            object v = string.IsNullOrEmpty(field) ? rs.DT.Rows[0][0] : rs.DT.Rows[0][field];
            return MakeNonNull(v);
        }

        /// <summary>True when the SELECT returns at least one row.</summary>
        public bool Exists(string sql, bool logErrors = true)
        {
            ADORecordset rs = null;
            if (!DoReadQuery(sql, ref rs, true, logErrors))
                return false;
            return !rs.EOF;
        }

        /// <summary>The first column of every row of the SELECT.</summary>
        public List<string> GetList(string sql)
        {
            var list = new List<string>();
            ADORecordset rs = null;
            if (!DoReadQuery(sql, ref rs, true))
                return list;
            foreach (DataRow row in rs.DT.Rows)
                list.Add(MakeNonNull(row[0]));
            return list;
        }

        /// <summary>The first column of every remaining row of a recordset (with <paramref name="fixNulls"/> a NULL gives "", else null).</summary>
        public List<string> GetList(IRecordset rs, bool fixNulls)
        {
            var list = new List<string>();
            while (!rs.EOF)
            {
                object v = rs.Fields[0].Value;
                list.Add(fixNulls || !(v is DBNull) ? MakeNonNull(v) : null);
                rs.MoveNext();
            }
            return list;
        }

        /// <summary>The first column of every row, each wrapped in <paramref name="quote"/>, joined by <paramref name="delim"/>.</summary>
        public string GetDelimitedString(string sql, string delim, string quote)
        {
            return string.Join(delim, GetList(sql).Select(v => quote + v + quote));
        }

        /// <summary>The first column of every remaining row of a recordset, quoted and joined.</summary>
        public string GetDelimitedString(IRecordset rs, string delim, string quote)
        {
            var parts = new List<string>();
            while (!rs.EOF)
            {
                parts.Add(quote + MakeNonNull(rs.Fields[0].Value) + quote);
                rs.MoveNext();
            }
            return string.Join(delim, parts);
        }

        /// <summary>The current row of a recordset as a dictionary of column name to text (with <paramref name="fixNulls"/> a NULL gives "", else null).</summary>
        public SILDictionary<string, string> RSRow2Hashtable(IRecordset rs, bool fixNulls)
        {
            var h = new SILDictionary<string, string>(string.Empty);
            // The fields' enumerator reads each value as it is (a NULL as DBNull); 026's Fields[index] reads text and throws on a NULL.
            foreach (var f in rs.Fields)
                h[f.Name] = fixNulls || !(f.Value is DBNull) ? MakeNonNull(f.Value) : null;
            return h;
        }

        /// <summary>The rows of a SELECT as XML: one element per row named <paramref name="recordTag"/>.</summary>
        public string DoXMLQuery(string sql, string recordTag)
        {
            if (Connection == null)
                return string.Empty;
            string xml = Connection.DoRead_XML(sql, null, recordTag, out string reason);
            if (!string.IsNullOrEmpty(reason))
                LogError("SILDBWrap.DoXMLQuery: " + reason);
            return xml;
        }

        #endregion

        #region Locks

        /// <summary>Takes a named server lock, waiting up to <paramref name="timeoutSeconds"/>.</summary>
        public bool GetLock(string name, int timeoutSeconds = 10)
        {
            return Connection != null && Connection.GetLock(name, timeoutSeconds);
        }

        public bool ReleaseLock(string name)
        {
            return Connection != null && Connection.ReleaseLock(name);
        }

        #endregion

        #region SQL text helpers

        private bool IsSqlServer => Connection != null && Connection.Engine == SIDBEngine.SQLServer;

        /// <summary>The current time as an SQL literal, or as bare text (for insert dictionaries) when <paramref name="noQuotes"/>.</summary>
        public string NiceNow(bool noQuotes = false)
        {
            string s = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
            return noQuotes ? s : "'" + s + "'";
        }

        /// <summary>A date as a quoted SQL literal; date only when <paramref name="dateOnly"/>.</summary>
        public string FormatDate(DateTime value, bool dateOnly)
        {
            return "'" + value.ToString(dateOnly ? "yyyy-MM-dd" : "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "'";
        }

        /// <summary>A date and time as a quoted SQL literal; date only when <paramref name="dateOnly"/>.</summary>
        public string FormatDateTime(DateTime value, bool dateOnly = false)
        {
            return FormatDate(value, dateOnly);
        }

        public string EscapeName(string name)
        {
            if (Connection != null)
                return Connection.EscapeName(name);
            return "`" + name.Replace("`", "``") + "`";
        }

        public string EscapeValue(string value)
        {
            if (Connection != null)
                return Connection.EscapeValue(value ?? string.Empty);
            return (value ?? string.Empty).Replace("\\", "\\\\").Replace("'", "''");
        }

        /// <summary>A value escaped and wrapped in single quotes.</summary>
        public string QuoteForSQL(string value)
        {
            return "'" + EscapeValue(value) + "'";
        }

        /// <summary>Wraps statements (separated by ";") in a transaction for the engine.</summary>
        public string GetTransactionSQL(string statements)
        {
            statements = statements.TrimEnd();
            if (!statements.EndsWith(";"))
                statements += ";";
            return IsSqlServer
                ? "BEGIN TRANSACTION; " + statements + " COMMIT TRANSACTION;"
                : "START TRANSACTION; " + statements + " COMMIT;";
        }

        /// <summary>An UPDATE of <paramref name="table"/> joined to another table, in the engine's dialect.</summary>
        public string GetUpdateWithJoinSQL(string table, string setClause, string joinClause, string whereClause)
        {
            if (IsSqlServer)
                return "UPDATE " + table + " " + setClause + " FROM " + table + " " + joinClause + " " + whereClause;
            return "UPDATE " + table + " " + joinClause + " " + setClause + " " + whereClause;
        }

        /// <summary>A factory of DELETE builders on the given table.</summary>
        public Func<SqlDeleteBuilder> GetDeleteBuilderFactory(SqlTable table)
        {
            return () => new SqlDeleteBuilder(this, table);
        }

        #endregion

        #region Static helpers

        /// <summary>The value as text; null and DBNull give <paramref name="defaultValue"/>.</summary>
        public static string MakeNonNull(object value, object defaultValue = null)
        {
            if (value == null || value is DBNull)
                return defaultValue == null ? string.Empty : Convert.ToString(defaultValue, CultureInfo.InvariantCulture);
            if (value is DateTime dt)
                return dt.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
            if (value is bool b)
                return b ? "1" : "0";
            return Convert.ToString(value, CultureInfo.InvariantCulture);
        }

        /// <summary>A date in the stored "yyyy-MM-dd HH:mm:ss" form.</summary>
        public static string DateTimeToSNIFormat(DateTime value)
        {
            return value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
        }

        #endregion
    }
}
