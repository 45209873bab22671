/*
 * Base class for engine-specific workers. It holds the connection, the options bag and the execute
 * flag, declares the abstract schema and DDL operations, and supplies helpers that build commands,
 * run them and raise statement events around each one. Reads always run; non-query statements run
 * only while DoExecuteStatements is true but are reported either way, which lets a dry run log its
 * SQL. Callers fill Options, and subclasses read them through typed getters that fall back to
 * defaults.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;

namespace ValvoVex.DB
{
    public abstract class DatabaseInitializerWorker : IDatabaseInitializerWorker
    {
        protected bool doexec = true;
        /// <summary>
        /// Applied to every command from GetDbCommand, in seconds: 28800 s = 8 hours.
        /// </summary>
        protected int commandtimeoutsecs = 28800; // 8 hours

        protected IDbConnection conn;

        protected DatabaseInitializerWorker(IDbConnection dbconnection)
        {
            this.conn = dbconnection;
        }

        private Dictionary<string, object> options;
        public Dictionary<string, Object> Options
        {
            // Created lazily on first access, so callers never receive null.
            get { return this.options ?? (this.options = new Dictionary<string, Object>()); }
        }

        public abstract DatabaseType DatabaseType { get; }

        public bool DoExecuteStatements
        {
            get { return this.doexec; }
            set { this.doexec = value; }
        }

        public void SetDbConnection(IDbConnection dbconnection)
        {
            this.conn = dbconnection;
        }

        public event EventHandler<DbStatementEventArgs> DbStatementEvent;
        public event EventHandler<DbStatementEventArgs> DbStatementCompleteEvent;

        public virtual void RunPrePopulateActions(DbSchema schema) { }
        public virtual void RunPreUpdateActions(DbSchema schema) { }
        public virtual void RunPostPopulateActions(DbSchema schema) { }
        public virtual void RunPostUpdateActions(DbSchema schema) { }

        public abstract DbSchema GetSchemaFromConnection();
        public abstract IDataReader GetRecordsExceedingDataLength(DbSchema.DbTable table, DbSchema.DbTableColumn column, int maxlen);
        public abstract bool AnyRecordsExceedDataLength(DbSchema.DbTable table, DbSchema.DbTableColumn column, int maxlen);
        public abstract bool TruncateColumnData(DbSchema.DbTable table, DbSchema.DbTableColumn column, string recordid, string columnvalue, int maxlen);
        public abstract void ApplySchemaVersion(DbSchema schema);
        public abstract void DropTable(string tablename, bool ifExists);
        public abstract void ClearTable(string tablename);
        public abstract void CreateTable(DbSchema.DbTable table);
        public abstract bool UpdateTable(DbSchema.DbTable oldtable, DbSchema.DbTable newtable);
        public abstract void DropTableElements(DbSchema.DbTable table, System.Collections.Generic.ICollection<DbSchema.DbTableElement> elements);
        public abstract long CountTableRows(DbSchema.DbTable table, bool fast = false);
        public abstract long GetDatabaseSize();
        public abstract int RunSqlScript(string statements);

        /// <summary>
        /// Makes a fresh command from the current conn on each call, so SetDbConnection affects
        /// only later commands.
        /// </summary>
        private IDbCommand GetDbCommand(string sql)
        {
            IDbCommand cmd = conn.CreateCommand();
            cmd.CommandText = sql;
            cmd.CommandType = CommandType.Text;
            cmd.CommandTimeout = this.commandtimeoutsecs;
            return cmd;
        }

        /// <summary>
        /// Formats args into the SQL text, raises the start event, runs ExecuteReader, then raises
        /// the complete event, with an empty table name and the executed flag true. The reader is
        /// returned open, and the caller closes it.
        /// </summary>
        protected IDataReader DoReadQuery(string sqlformat, params object[] args)
        {
            string statement = string.Format(sqlformat, args);
            OnDbSelect(statement);

            IDataReader reader = GetDbCommand(statement).ExecuteReader();

            OnDbSelectComplete(statement);

            return reader;
        }

        /// <summary>
        /// An empty formatted statement returns 0 and raises no events. Otherwise the start event
        /// always fires, while execution and the complete event happen only when doexec is true.
        /// Returns the affected row count, or 0 on a dry run.
        /// </summary>
        protected int DoExecuteQuery(string table, string sqlformat, params object[] args)
        {
            int count = 0;
            string statement = string.Format(sqlformat, args);
            if (string.IsNullOrEmpty(statement)) return count;

            OnDbExecute(table, statement);

            if(this.doexec)
            {
                count = GetDbCommand(statement).ExecuteNonQuery();
                OnDbExecuteComplete(table, statement);
            }
            return count;
        }

        protected static string JoinForSQL(IEnumerable<string> Statements)
        {
            // Puts each item on its own line, indented two spaces, separated by commas and framed
            // by newlines: ["a INT", "b INT"] becomes newline, "  a INT,", newline, "  b INT",
            // newline.
            return Environment.NewLine + "  " + string.Join("," + Environment.NewLine + "  ", Statements) + Environment.NewLine;
        }

        protected void OnDbSelect(string Statement)
        {
            EventHandler<DbStatementEventArgs> handlers = DbStatementEvent;
            if (handlers != null)
            {
                // Query events carry a null sender and are always flagged as executed, because
                // reads ignore doexec.
                handlers(null, new DbStatementEventArgs(string.Empty, Statement, DbStatementEventArgs.StatementType.QUERY, true));
            }
        }

        protected void OnDbSelectComplete(string Statement)
        {
            EventHandler<DbStatementEventArgs> handlers = DbStatementCompleteEvent;
            if (handlers != null)
            {
                handlers(null, new DbStatementEventArgs(string.Empty, Statement, DbStatementEventArgs.StatementType.QUERY, true));
            }
        }

        protected void OnDbExecute(string Table, string Statement)
        {
            EventHandler<DbStatementEventArgs> handlers = DbStatementEvent;
            if (handlers != null)
            {
                // The executed flag mirrors doexec, so dry-run listeners see false.
                handlers(null, new DbStatementEventArgs(Table, Statement, DbStatementEventArgs.StatementType.NONQUERY, this.doexec));
            }
        }

        protected void OnDbExecuteComplete(string Table, string Statement)
        {
            EventHandler<DbStatementEventArgs> handlers = DbStatementCompleteEvent;
            if (handlers != null)
            {
                handlers(null, new DbStatementEventArgs(Table, Statement, DbStatementEventArgs.StatementType.NONQUERY, this.doexec));
            }
        }

        /// <summary>
        /// Returns the stored value's ToString text; a missing key or a null value gives
        /// defaultValue.
        /// </summary>
        protected string GetStringOption(string optionName, string defaultValue = "")
        {
            string val = defaultValue;
            if (this.Options.ContainsKey(optionName))
            {
                if (this.Options[optionName] != null)
                {
                    return this.Options[optionName].ToString();
                }
            }
            return val;
        }

        /// <summary>
        /// A boxed int is returned as is; any other non-null value is parsed with Int32.TryParse,
        /// so "30" gives 30, while "abc", null or a missing key give defaultValue.
        /// </summary>
        protected int GetIntOption(string optionName, int defaultValue = 0)
        {
            int val = defaultValue;
            if (this.Options.ContainsKey(optionName))
            {
                if (this.Options[optionName] is int)
                {
                    return (int)this.Options[optionName]; 
                }
                else
                {
                    int temp;
                    if (this.Options[optionName] != null && Int32.TryParse(this.Options[optionName].ToString(), out temp))
                    {
                        return temp;
                    }
                }
            }
            return val;
        }

    }
}
