using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Sorting;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// What the engines share: the globals, the engine that keeps the last error, and queries with
    /// their values passed as parameters.
    /// </summary>
    public abstract class SILSubEngine
    {
        /// <summary>The engine that keeps the last error.</summary>
        protected abstract SILEngine Engine { get; }

        protected abstract SILGlobals Globs { get; }

        protected DbConn Conn => Globs.objWrap.Connection;

        protected SILCurrentUser User => Globs.objUser;

        /// <summary>The address the organization's mails come from: its form response address, else the registry's EmailAddrAutomation.</summary>
        protected string FromAddress()
        {
            string address = User.InstFormResponseEmail;
            if (!SILUtility.isValidEmail(address))
                address = RegUtility.GetSILRegValueDef("EmailAddrAutomation", "automation@localhost");
            return address;
        }

        /// <summary>Sets the engine's last error and returns false.</summary>
        protected bool Fail(int code, string description)
        {
            Engine.SetError(code, description);
            return false;
        }

        protected static Dictionary<string, object> P(params object[] nameValues)
        {
            var d = new Dictionary<string, object>();
            for (int i = 0; i + 1 < nameValues.Length; i += 2)
                d[(string)nameValues[i]] = nameValues[i + 1] ?? DBNull.Value;
            return d;
        }

        /// <summary>The rows of a SELECT, or null (with the engine error set) when it fails.</summary>
        protected DataTable Rows(string sql, Dictionary<string, object> parameters = null)
        {
            if (Conn == null)
            {
                Fail(ErrDatabase, "No database connection");
                return null;
            }
            DataSet ds = Conn.DoRead_DS(sql, parameters, out string reason);
            if (!string.IsNullOrEmpty(reason) || ds == null || ds.Tables.Count == 0)
            {
                Fail(ErrDatabase, "Database error: " + reason);
                return null;
            }
            return ds.Tables[0];
        }

        protected DataRow Row(string sql, Dictionary<string, object> parameters = null)
        {
            DataTable t = Rows(sql, parameters);
            return t == null || t.Rows.Count == 0 ? null : t.Rows[0];
        }

        protected string Value(string sql, Dictionary<string, object> parameters = null)
        {
            DataRow r = Row(sql, parameters);
            return r == null ? string.Empty : SILDBWrap.MakeNonNull(r[0]);
        }

        protected long Count(string sql, Dictionary<string, object> parameters = null)
        {
            long.TryParse(Value(sql, parameters), NumberStyles.Integer, CultureInfo.InvariantCulture, out long n);
            return n;
        }

        protected bool Exec(string sql, Dictionary<string, object> parameters = null)
        {
            if (Conn == null)
                return Fail(ErrDatabase, "No database connection");
            if (!Conn.DoExec(sql, parameters, out string reason))
                return Fail(ErrDatabase, "Database error: " + reason);
            return true;
        }

        /// <summary>Inserts a row and returns its new auto-increment ID (0 on failure).</summary>
        protected long Insert(string table, Dictionary<string, object> values)
        {
            var cols = values.Keys.ToList();
            var parms = new Dictionary<string, object>();
            for (int i = 0; i < cols.Count; i++)
                parms["@v" + i] = values[cols[i]] ?? DBNull.Value;
            string sql = "INSERT INTO " + table + " (" + string.Join(",", cols.Select(c => Conn.EscapeName(c))) + ") VALUES (" +
                         string.Join(",", cols.Select((c, i) => "@v" + i)) + "); SELECT LAST_INSERT_ID()";
            if (Conn == null)
            {
                Fail(ErrDatabase, "No database connection");
                return 0;
            }
            DataSet ds = Conn.DoRead_DS(sql, parms, out string reason);
            if (!string.IsNullOrEmpty(reason) || ds == null || ds.Tables.Count == 0 || ds.Tables[0].Rows.Count == 0)
            {
                Fail(ErrDatabase, "Database error: " + reason);
                return 0;
            }
            return Convert.ToInt64(ds.Tables[0].Rows[0][0], CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Reads one page of a SELECT (without ORDER BY) sorted by the column, and fills the
        /// collection info with the total count and the page actually returned. A page size of
        /// -1 or 0 returns every row.
        /// </summary>
        protected DataTable Page(string select, string from, Dictionary<string, object> parameters, ref OutCollectionInfo info,
            int pageNum, int perPage, string sortColumn, bool ascending)
        {
            if (info == null)
                info = new OutCollectionInfo();
            long total = Count("SELECT COUNT(*) " + from, parameters);
            if (pageNum < 1)
                pageNum = 1;
            string sql = select + " " + from;
            if (!string.IsNullOrEmpty(sortColumn))
                sql += " ORDER BY " + sortColumn + (ascending ? " ASC" : " DESC");
            if (perPage > 0)
                sql += " LIMIT " + ((long)(pageNum - 1) * perPage).ToString(CultureInfo.InvariantCulture) + "," + perPage.ToString(CultureInfo.InvariantCulture);
            DataTable t = Rows(sql, parameters);
            if (t == null)
                return null;
            info.TotalItems = total;
            info.ActualPageNumber = pageNum;
            info.CalculatedPageSize = perPage > 0 ? perPage : (int)Math.Max(total, 1);
            if (!string.IsNullOrEmpty(sortColumn))
                info.SortedFields = new List<SortFieldDto> { new SortFieldDto { SortField = sortColumn, SortDirection = ascending ? SortDirectionEnum.asc : SortDirectionEnum.desc } };
            return t;
        }

        /// <summary>The column the caller's sort field names, if it is one of the allowed ones, else the default.</summary>
        protected static string SortColumn(string sortBy, string defaultColumn, params string[] allowed)
        {
            if (string.IsNullOrEmpty(sortBy))
                return defaultColumn;
            string match = allowed.FirstOrDefault(a => string.Equals(a, sortBy, StringComparison.OrdinalIgnoreCase));
            return match ?? defaultColumn;
        }

        protected static string S(DataRow r, string col) => r.Table.Columns.Contains(col) ? SILDBWrap.MakeNonNull(r[col]) : string.Empty;

        protected static int I(DataRow r, string col)
        {
            int.TryParse(S(r, col), NumberStyles.Integer, CultureInfo.InvariantCulture, out int v);
            return v;
        }

        protected static long L(DataRow r, string col)
        {
            long.TryParse(S(r, col), NumberStyles.Integer, CultureInfo.InvariantCulture, out long v);
            return v;
        }

        protected static DateTime D(DataRow r, string col)
        {
            if (!r.Table.Columns.Contains(col) || r[col] is DBNull)
                return DateTime.MinValue;
            return r[col] is DateTime dt ? dt : DateTime.TryParse(S(r, col), CultureInfo.InvariantCulture, DateTimeStyles.None, out dt) ? dt : DateTime.MinValue;
        }

        protected string Now => DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);

        /// <summary>Engine error numbers the handlers map to error types.</summary>
        public const int ErrSuccess = 0;
        public const int ErrDatabase = 1000;
        public const int ErrForbidden = 2010;
        public const int ErrUserNotFound = 2020;
        public const int ErrFolderNotFound = 2020;
        public const int ErrInvalidId = 2056;
        public const int ErrNameInvalid = 2076;
        public const int ErrAlreadyExists = 2088;
        public const int ErrNotFound = 3116;
        public const int ErrBadValue = 3108;
        public const int ErrBadAttachment = 4405;
    }
}
