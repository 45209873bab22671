using System;
using System.Collections.Generic;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Fluent builder of one SELECT: columns, joins, WHERE terms (values as parameters), ORDER BY and
    /// a row limit; runs it as a recordset, a count or XML.
    /// </summary>
    public partial class SQLBasicBuilder
    {
        public enum OrderDirection
        {
            Ascending,
            Descending,
            ASC = Ascending,
            Asc = Ascending,
            DESC = Descending,
            Desc = Descending,
        }

        private readonly IQueryFormatter m_formatter;
        private readonly IRecordsetFactory m_factory;
        private readonly string m_table;
        private readonly bool m_allowReadOnly;
        private readonly List<string> m_select = new List<string>();
        private readonly List<string> m_joins = new List<string>();
        private readonly List<string> m_orderBy = new List<string>();
        private string m_where = string.Empty;
        private readonly Dictionary<string, object> m_parameters = new Dictionary<string, object>();

        public SQLBasicBuilder(IQueryFormatter formatter, IRecordsetFactory factory, string table, bool allowReadOnly = false)
        {
            m_formatter = formatter;
            m_factory = factory;
            m_table = table;
            m_allowReadOnly = allowReadOnly;
        }

        public SQLBasicBuilder(SILDBWrap wrap, string table, bool allowReadOnly = false)
            : this(wrap.Connection, wrap.Connection, table, allowReadOnly)
        {
        }

        public SQLBasicBuilder(SILDBWrap wrap, SqlTable table, bool allowReadOnly = false)
            : this(wrap, table.GetTableNameAttribute(), allowReadOnly)
        {
        }

        /// <summary>Most rows returned; 0 for no limit.</summary>
        public int Limit { get; set; }

        public SQLBasicBuilder SetLimit(int limit)
        {
            Limit = limit;
            return this;
        }

        private string Col(string table, string column) => m_formatter.FormatName(table) + "." + m_formatter.FormatName(column);

        #region SELECT list

        public SQLBasicBuilder AddColumnToSelect(string column)
        {
            m_select.Add(m_formatter.FormatName(column));
            return this;
        }

        public SQLBasicBuilder AddColumnToSelect(string table, string column)
        {
            m_select.Add(Col(table, column));
            return this;
        }

        public SQLBasicBuilder AddColumnsToSelect(params string[] columns)
        {
            foreach (var c in columns) AddColumnToSelect(c);
            return this;
        }

        public SQLBasicBuilder AddAllColumnsToSelect
        {
            get
            {
                m_select.Add("*");
                return this;
            }
        }

        public SQLBasicBuilder AddColumnsToSelect(SqlTable table, params string[] columns)
        {
            foreach (var c in columns) AddColumnToSelect(table.GetTableNameAttribute(), c);
            return this;
        }

        /// <summary>table.column AS alias.</summary>
        public SQLBasicBuilder AddAliasColumnToSelect(SqlTable table, string column, string alias)
        {
            m_select.Add(Col(table.GetTableNameAttribute(), column) + " AS " + m_formatter.FormatName(alias));
            return this;
        }

        /// <summary>Adds an SQL expression to the select list as it is.</summary>
        public SQLBasicBuilder AddLiteralToSelect(string expression)
        {
            m_select.Add(expression);
            return this;
        }

        /// <summary>Adds an SQL expression under an alias.</summary>
        public SQLBasicBuilder AddComputedColumnToSelect(string expression, string alias)
        {
            m_select.Add(expression + " AS " + m_formatter.FormatName(alias));
            return this;
        }

        #endregion

        #region Joins

        public SQLBasicBuilder AddLeftJoin(string table, string onClause)
        {
            m_joins.Add("LEFT JOIN " + table + " ON " + onClause);
            return this;
        }

        public SQLBasicBuilder AddLeftJoin(string table, string alias, string onClause)
        {
            m_joins.Add("LEFT JOIN " + table + " AS " + alias + " ON " + onClause);
            return this;
        }

        public SQLBasicBuilder AddLeftJoin(SqlTable table, string onClause) => AddLeftJoin(table.GetTableNameAttribute(), onClause);

        public SQLBasicBuilder AddInnerJoin(string table, string onClause)
        {
            m_joins.Add("INNER JOIN " + table + " ON " + onClause);
            return this;
        }

        #endregion

        #region WHERE

        private SQLBasicBuilder AddToWhere(string op, string condition)
        {
            m_where = m_where.Length == 0 ? "(" + condition + ")" : m_where + " " + op + " (" + condition + ")";
            return this;
        }

        public SQLBasicBuilder AddAndToWhere(string condition) => AddToWhere("AND", condition);

        public SQLBasicBuilder AddOrToWhere(string condition) => AddToWhere("OR", condition);

        private string NewParameter(object value)
        {
            string name = m_formatter.FormatParameterName("w" + m_parameters.Count);
            m_parameters[name] = (object)value ?? DBNull.Value;
            return name;
        }

        /// <summary>column = value, the value passed as a parameter.</summary>
        public SQLBasicBuilder AddAndColumnEqualsToWhere<T>(string column, T value, bool escapeName = true)
        {
            return AddAndToWhere((escapeName ? m_formatter.FormatName(column) : column) + "=" + NewParameter(value));
        }

        /// <summary>column &lt;&gt; value, the value passed as a parameter.</summary>
        public SQLBasicBuilder AddAndColumnNotEqualsToWhere<T>(string column, T value, bool escapeName = true)
        {
            return AddAndToWhere((escapeName ? m_formatter.FormatName(column) : column) + "<>" + NewParameter(value));
        }

        /// <summary>Gives a value to a parameter the WHERE text names (formatted by the connection).</summary>
        public SQLBasicBuilder WithParameter(string name, object value)
        {
            m_parameters[name] = value ?? DBNull.Value;
            return this;
        }

        #endregion

        #region ORDER BY

        public SQLBasicBuilder AddColumnToOrderBy(string column, OrderDirection direction)
        {
            m_orderBy.Add(m_formatter.FormatName(column) + (direction == OrderDirection.Descending ? " DESC" : " ASC"));
            return this;
        }

        public SQLBasicBuilder AddColumnToOrderBy(string table, string column, OrderDirection direction)
        {
            m_orderBy.Add(Col(table, column) + (direction == OrderDirection.Descending ? " DESC" : " ASC"));
            return this;
        }

        #endregion

        #region Running

        private string FromAndWhere()
        {
            string sql = " FROM " + m_table;
            if (m_joins.Count > 0) sql += " " + string.Join(" ", m_joins);
            if (m_where.Length > 0) sql += " WHERE " + m_where;
            return sql;
        }

        /// <summary>The SELECT text (values are parameters).</summary>
        public string GetQuery()
        {
            bool sqlServer = (m_factory as DbConn)?.Engine == SIDBEngine.SQLServer;
            string top = Limit > 0 && sqlServer ? "TOP " + Limit + " " : string.Empty;
            string sql = "SELECT " + top + (m_select.Count == 0 ? "*" : string.Join(",", m_select)) + FromAndWhere();
            string order = string.Join(",", m_orderBy);
            if (order.Length > 0)
                sql += " ORDER BY " + order;
            if (Limit > 0 && !sqlServer)
                sql += " LIMIT " + Limit;
            return sql;
        }

        /// <summary>Runs the SELECT; the rows are read at once.</summary>
        public IRecordset SelectQuery()
        {
            IRecordset rs = m_factory.GetRecordset(GetQuery(), m_parameters, true, out string error, m_allowReadOnly);
            if (!string.IsNullOrEmpty(error))
                throw new SILException(error);
            return rs;
        }

        /// <summary>True when the SELECT returns at least one row.</summary>
        public bool SelectExists()
        {
            string inner = "SELECT " + (m_select.Count == 0 ? "*" : string.Join(",", m_select)) + FromAndWhere();
            string sql = "SELECT CASE WHEN EXISTS (" + inner + ") THEN 1 ELSE 0 END";
            using (IRecordset rs = m_factory.GetRecordset(sql, m_parameters, true, out string error, m_allowReadOnly))
            {
                if (!string.IsNullOrEmpty(error))
                    throw new SILException(error);
                return !rs.EOF && Convert.ToInt32(rs.Fields[0].Value) == 1;
            }
        }

        /// <summary>The number of rows the SELECT (without its limit) returns.</summary>
        public int CountQuery(string column)
        {
            string inner = "SELECT " + (m_select.Count == 0 ? "*" : string.Join(",", m_select)) + FromAndWhere();
            string sql = "SELECT COUNT(*) FROM (" + inner + ") AS sbbcount";
            using (IRecordset rs = m_factory.GetRecordset(sql, m_parameters, true, out string error, m_allowReadOnly))
            {
                if (!string.IsNullOrEmpty(error))
                    throw new SILException(error);
                return rs.EOF ? 0 : Convert.ToInt32(rs.Fields[0].Value);
            }
        }

        /// <summary>The rows as XML, one element per row named <paramref name="recordTag"/>.</summary>
        public string SelectQueryXML(string recordTag)
        {
            var conn = m_factory as DbConn;
            if (conn == null)
                throw new SILException("SelectQueryXML needs a database connection");
            string xml = conn.DoRead_XML(GetQuery(), m_parameters, recordTag, out string reason);
            if (!string.IsNullOrEmpty(reason))
                throw new SILException(reason);
            return xml;
        }

        #endregion
    }

    /// <summary>A built statement that runs without returning rows.</summary>
    public abstract class SqlExecutableQueryBuilder
    {
        protected readonly SILDBWrap m_wrap;
        protected readonly string m_table;
        protected string m_where = string.Empty;
        protected readonly Dictionary<string, object> m_parameters = new Dictionary<string, object>();
        protected bool m_allowNoWhere;

        protected SqlExecutableQueryBuilder(SILDBWrap wrap, string table)
        {
            m_wrap = wrap;
            m_table = table;
        }

        protected string NewParameter(object value)
        {
            string name = "@q" + m_parameters.Count;
            m_parameters[name] = (object)value ?? DBNull.Value;
            return name;
        }

        /// <summary>A parameter named after the column holding the value, or the value quoted as a literal.</summary>
        protected string ColumnValue(string column, object value, bool asParameter)
        {
            if (!asParameter)
                return m_wrap.Connection.QuoteValue(Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture));
            m_parameters[column] = value ?? DBNull.Value;
            return m_wrap.Connection.FormatParameterName(column);
        }

        protected void AddWhere(string condition)
        {
            m_where = m_where.Length == 0 ? "(" + condition + ")" : m_where + " AND (" + condition + ")";
        }

        /// <summary>The statement's parameters by name; a caller may set a value again before each run.</summary>
        public Dictionary<string, object> Parameters => m_parameters;

        /// <summary>The statement text (values are parameters).</summary>
        public abstract string GetQuery();

        /// <summary>
        /// Runs the statement. Without a WHERE term it refuses to run unless AllowNoWhereClauses was set,
        /// so that no statement touches every row by mistake.
        /// </summary>
        public bool Execute()
        {
            if (m_where.Length == 0 && !m_allowNoWhere)
                throw new SILException("Refusing to run a statement on " + m_table + " without a WHERE clause");
            return m_wrap.DoUpdateQuery(GetQuery(), m_parameters);
        }

        /// <summary>Runs the statement as Execute() does; the connection's error text comes back in errorMessage.</summary>
        public bool Execute(ref string errorMessage)
        {
            if (m_where.Length == 0 && !m_allowNoWhere)
                throw new SILException("Refusing to run a statement on " + m_table + " without a WHERE clause");
            bool ok = m_wrap.Connection.ExecuteQuery(GetQuery(), m_parameters, out string reason);
            errorMessage = reason;
            return ok;
        }
    }

    public partial class SqlUpdateBuilder : SqlExecutableQueryBuilder
    {
        private readonly List<string> m_sets = new List<string>();

        public SqlUpdateBuilder(SILDBWrap wrap, string table) : base(wrap, table) { }

        public SqlUpdateBuilder(SILDBWrap wrap, SqlTable table) : base(wrap, table.GetTableNameAttribute()) { }

        public SqlUpdateBuilder AddColumnValue<T>(string column, T value)
        {
            m_sets.Add(m_wrap.EscapeName(column) + "=" + NewParameter(value));
            return this;
        }

        /// <summary>column = an SQL expression, put in as it is.</summary>
        public SqlUpdateBuilder AddRawColumnValue(string column, string expression)
        {
            m_sets.Add(m_wrap.EscapeName(column) + "=" + expression);
            return this;
        }

        /// <summary>
        /// column = value; asParameter passes the value as a parameter named after the column (Parameters[column]),
        /// else as a quoted literal.
        /// </summary>
        public SqlUpdateBuilder AddColumnValue(string column, object value, bool asParameter)
        {
            m_sets.Add(m_wrap.EscapeName(column) + "=" + ColumnValue(column, value, asParameter));
            return this;
        }

        /// <summary>column = the database's current time.</summary>
        public SqlUpdateBuilder AddCurrentTimestampColumn(string column) => AddRawColumnValue(column, "CURRENT_TIMESTAMP");

        public SqlUpdateBuilder AddAndColumnEqualsToWhere<T>(string column, T value)
        {
            AddWhere(m_wrap.EscapeName(column) + "=" + NewParameter(value));
            return this;
        }

        public SqlUpdateBuilder AddAndToWhere(string condition)
        {
            AddWhere(condition);
            return this;
        }

        public SqlUpdateBuilder AllowNoWhereClauses(bool allow)
        {
            m_allowNoWhere = allow;
            return this;
        }

        public override string GetQuery()
        {
            string sql = "UPDATE " + m_table + " SET " + string.Join(",", m_sets);
            return m_where.Length > 0 ? sql + " WHERE " + m_where : sql;
        }
    }

    /// <summary>An INSERT of one row, run on the connection given as formatter and executer.</summary>
    public class SqlInsertBuilder : SqlExecutableQueryBuilder
    {
        private readonly List<string> m_columns = new List<string>();
        private readonly List<string> m_values = new List<string>();

        public SqlInsertBuilder(IQueryFormatter formatter, IQueryExecuter executer, SqlTable table)
            : base(new SILDBWrap(null) { Connection = (DbConn)executer }, table.GetTableNameAttribute())
        {
            m_allowNoWhere = true;
        }

        public SqlInsertBuilder(SILDBWrap wrap, SqlTable table) : base(wrap, table.GetTableNameAttribute())
        {
            m_allowNoWhere = true;
        }

        /// <summary>The column with a value; asParameter passes it as a parameter named after the column.</summary>
        public SqlInsertBuilder AddColumnValue(string column, object value, bool asParameter)
        {
            m_columns.Add(m_wrap.EscapeName(column));
            m_values.Add(ColumnValue(column, value, asParameter));
            return this;
        }

        /// <summary>The column set to the database's current time.</summary>
        public SqlInsertBuilder AddCurrentTimestampColumn(string column)
        {
            m_columns.Add(m_wrap.EscapeName(column));
            m_values.Add("CURRENT_TIMESTAMP");
            return this;
        }

        public override string GetQuery()
        {
            return "INSERT INTO " + m_table + " (" + string.Join(",", m_columns) + ") VALUES (" + string.Join(",", m_values) + ")";
        }
    }

    public class SqlDeleteBuilder : SqlExecutableQueryBuilder
    {
        public SqlDeleteBuilder(SILDBWrap wrap, SqlTable table) : base(wrap, table.GetTableNameAttribute()) { }

        public SqlDeleteBuilder(SILDBWrap wrap, string table) : base(wrap, table) { }

        public SqlDeleteBuilder AddAndToWhere(string condition)
        {
            AddWhere(condition);
            return this;
        }

        public SqlDeleteBuilder AddAndColumnEqualsToWhere<T>(string column, T value)
        {
            AddWhere(m_wrap.EscapeName(column) + "=" + NewParameter(value));
            return this;
        }

        public override string GetQuery()
        {
            string sql = "DELETE FROM " + m_table;
            return m_where.Length > 0 ? sql + " WHERE " + m_where : sql;
        }
    }

    /// <summary>Insert builders: one row (DMLRecord) or many rows in one statement (DMLBulkInsert).</summary>
    public partial class DMLRecord
    {
        private readonly SILGlobals m_globs;
        private readonly string m_table;
        private SILDictionary<string, string> m_values = new SILDictionary<string, string>(string.Empty);

        public DMLRecord(SILGlobals globs, string table)
        {
            m_globs = globs;
            m_table = table;
        }

        public void AddColumn(string column, object value)
        {
            m_values[column] = SILDBWrap.MakeNonNull(value);
        }

        public bool DoInsert()
        {
            string table = m_table;
            SILDictionary<string, string> none = null;
            return m_globs.objWrap.DoInsertQuery(ref table, ref m_values, ref none) == (int)SILConst.EXIT_SUCCESS;
        }
    }

    public class DMLBulkInsert
    {
        private readonly SILGlobals m_globs;
        private readonly string m_table;
        private readonly string[] m_columns;
        private readonly List<object[]> m_rows = new List<object[]>();

        public DMLBulkInsert(SILGlobals globs, string table, string[] columns)
        {
            m_globs = globs;
            m_table = table;
            m_columns = columns;
        }

        public int Count => m_rows.Count;

        public void AddRecord(object[] values)
        {
            if (values.Length != m_columns.Length)
                throw new ArgumentException("DMLBulkInsert: " + values.Length + " values for " + m_columns.Length + " columns");
            m_rows.Add(values);
        }

        /// <summary>Inserts the rows gathered so far in one statement, then forgets them.</summary>
        public bool DoInserts()
        {
            if (m_rows.Count == 0)
                return true;
            var wrap = m_globs.objWrap;
            var parameters = new Dictionary<string, object>();
            var tuples = new List<string>();
            foreach (var row in m_rows)
            {
                var names = new List<string>();
                foreach (var v in row)
                {
                    string name = "@b" + parameters.Count;
                    parameters[name] = v ?? DBNull.Value;
                    names.Add(name);
                }
                tuples.Add("(" + string.Join(",", names) + ")");
            }
            string sql = "INSERT INTO " + m_table + " (" + string.Join(",", m_columns.Select(wrap.EscapeName)) + ") VALUES " + string.Join(",", tuples);
            bool ok = wrap.DoUpdateQuery(sql, parameters);
            if (ok) m_rows.Clear();
            return ok;
        }
    }
}
