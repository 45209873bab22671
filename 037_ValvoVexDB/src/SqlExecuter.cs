using System;
using System.Collections.Generic;
using System.Data;

namespace ValvoVex.DB {
  /// <summary>
  /// Contains the set of methods to manage sql that will be executed to a given database instance. This class, by itself, is designed to be
  /// extended so that a given instance is specific to the database type it will be executing to. As such, it contains a minimum of the
  /// methods that are needed, and those that have a need for database-specific interaction tend to get a database connection passed in. It
  /// also has some boilerplate event firing that notifies listeners when a database action is about to occur, and when it has completed, so
  /// that other classes and UI objects can interogate and appropriately report on what's happening at the database level.
  /// </summary>
  public abstract class SqlExecuter : ISqlExecuter {
    public IDbConnection Connection { get; set; }
    public event EventHandler<DbStatementEventArgs> DbStatementEvent;
    public event EventHandler<DbStatementEventArgs> DbStatementCompleteEvent;

    public bool DoExecuteStatements { get; set; }
    /// <summary>
    /// 28800 seconds is eight hours per command, which leaves room for long schema changes on large
    /// tables.
    /// </summary>
    protected int commandtimeoutsecs = 28800;
    public abstract DatabaseType DatabaseType { get; }

    public SqlExecuter(IDbConnection connection) {
      this.Connection = connection;
      DoExecuteStatements = true;
    }

    /// <summary>
    /// The statement is formatted with string.Format, so braces in sqlformat must be escaped when
    /// args are given. An empty result skips the run, returns 0 and raises no events.
    /// </summary>
    protected int DoExecuteQuery(string table, string sqlformat, params object[] args) {
      string sql = string.Format(sqlformat, args);
      if (string.IsNullOrEmpty(sql)) { return 0; }
      OnDbExecute(table, sql);
      // The start event still fires when DoExecuteStatements is false, so listeners see every
      // statement in a dry run; nothing runs and 0 is returned.
      if (!DoExecuteStatements) { return 0; }
      IDbCommand cmd = GetDbCommand(sql);
      // If execution throws, the complete event never fires for this statement.
      int res = cmd.ExecuteNonQuery();
      OnDbExecuteComplete(table, sql);
      return res;
    }

    IDbCommand GetDbCommand(string sql) {
      IDbCommand cmd = Connection.CreateCommand();
      cmd.CommandText = sql;
      cmd.CommandType = CommandType.Text;
      cmd.CommandTimeout = commandtimeoutsecs;
      return cmd;
    }

    protected IDataReader DoReadQuery(string sqlformat, params object[] args) {
      string sql = string.Format(sqlformat, args);
      OnDbSelect(sql);
      IDataReader res = GetDbCommand(sql).ExecuteReader();
      // This fires once the reader is open, before any rows are read. The caller owns the reader
      // and must dispose it.
      OnDbSelectComplete(sql);
      return res;
    }

    protected static string JoinForSQL(IEnumerable<string> Statements) {
      // Example: ["a int", "b int"] gives a newline, "  a int,", a newline, "  b int" and a
      // closing newline.
      return Environment.NewLine + "  " + string.Join("," + Environment.NewLine + "  ", Statements) + Environment.NewLine;
    }

    protected void OnDbSelect(string Statement) {
      if (DbStatementEvent != null) {
        // Queries always run, even in a dry run, so they are reported with true.
        DbStatementEvent(null, new DbStatementEventArgs(string.Empty, Statement, DbStatementEventArgs.StatementType.QUERY, true));
      }
    }

    protected void OnDbSelectComplete(string Statement) {
      if (DbStatementCompleteEvent != null) {
        DbStatementCompleteEvent(null, new DbStatementEventArgs(string.Empty, Statement, DbStatementEventArgs.StatementType.QUERY, true));
      }
    }

    protected void OnDbExecute(string Table, string Statement) {
      if (DbStatementEvent != null) {
        DbStatementEvent(null, new DbStatementEventArgs(Table, Statement, DbStatementEventArgs.StatementType.NONQUERY, DoExecuteStatements));
      }
    }

    protected void OnDbExecuteComplete(string Table, string Statement) {
      if (DbStatementCompleteEvent != null) {
        DbStatementCompleteEvent(null, new DbStatementEventArgs(Table, Statement, DbStatementEventArgs.StatementType.NONQUERY, DoExecuteStatements));
      }
    }
  }

  public interface ISqlExecuter {
    IDbConnection Connection { get; set; }
    DatabaseType DatabaseType { get; }
    event EventHandler<DbStatementEventArgs> DbStatementEvent;
    event EventHandler<DbStatementEventArgs> DbStatementCompleteEvent;
  }
}
