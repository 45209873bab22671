/*
 * Compares a target schema against the live database schema it gets from a worker, to estimate how
 * much data a migration touches and to find text values that would not fit once a column is
 * shortened. Each public check has an overload that fetches the current schema from the worker
 * itself. Column checks go through ForEachMatchingTableColumn, which raises TableColumnCheckEvent
 * for every target column and runs its action only where the same table and column name exist in
 * both schemas. SQL statement events raised by the worker are forwarded to this class's own
 * events.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;

namespace ValvoVex.DB
{
    public class DatabaseChecker
    {
        /// <summary>
        /// Engine-specific worker that every query goes through; set once by a constructor and also
        /// the source of the statement events forwarded by initWorkerEvents.
        /// </summary>
        protected IDatabaseInitializerWorker worker;

        public event EventHandler<TableColumnCheckEventArgs> TableColumnCheckEvent;
        protected void OnTableColumnCheck(DbSchema.DbTable table, DbSchema.DbTableColumn column)
        {
            TableColumnCheckEventArgs e = new TableColumnCheckEventArgs(table, column);
            // Copying the delegate to a local before the null check keeps a concurrent unsubscribe
            // from nulling it between the check and the call.
            EventHandler<TableColumnCheckEventArgs> handlers = TableColumnCheckEvent;
            if (handlers != null)
            {
                handlers(this, e);
            }
        }

        public event EventHandler<DataLengthExceedsLimitEventArgs> DataLengthExceedsLimitEvent;
        /// <summary>
        /// Raised once per offending row: data is that row's value for the checked column, and
        /// record holds every column of the row as name/value strings.
        /// </summary>
        protected void OnDataLengthExceedsLimit(DbSchema.DbTable table, DbSchema.DbTableColumn column, string data, List<KeyValuePair<string, string>> record)
        {
            DataLengthExceedsLimitEventArgs e = new DataLengthExceedsLimitEventArgs(table, column, data, record);
            EventHandler<DataLengthExceedsLimitEventArgs> handlers = DataLengthExceedsLimitEvent;
            if (handlers != null)
            {
                handlers(this, e);
            }
        }

        public event EventHandler<DbStatementEventArgs> DbStatementEvent;
        public event EventHandler<DbStatementEventArgs> DbStatementCompleteEvent;

        /// <summary>
        /// The factory picks the worker from the connection's runtime type and throws
        /// ArgumentException for an unsupported connection.
        /// </summary>
        public DatabaseChecker(IDbConnection dbconnection)
        {
            // Figure out the kind of db
            DatabaseInitializerWorkerFactory factory = new DatabaseInitializerWorkerFactory(dbconnection);
            this.worker = factory.GetWorkerInstance();
            
            initWorkerEvents();
        }

        /// <summary>
        /// Reuses an existing worker, as DatabaseInitializer.Update does, so both objects work over
        /// the same connection and the same DoExecuteStatements setting.
        /// </summary>
        internal DatabaseChecker(IDatabaseInitializerWorker worker)
        {
            this.worker = worker;
            initWorkerEvents();
        }

        /// <summary>
        /// The lambdas read this class's events only when the worker raises, so handlers added
        /// after construction still receive statements; the worker's sender is passed through
        /// unchanged.
        /// </summary>
        private void initWorkerEvents()
        {
            this.worker.DbStatementEvent += (sender, args) =>
            {
                EventHandler<DbStatementEventArgs> handlers = this.DbStatementEvent;
                if (handlers != null)
                {
                    handlers(sender, args);
                }
            };
            this.worker.DbStatementCompleteEvent += (sender, args) =>
            {
                EventHandler<DbStatementEventArgs> handlers = this.DbStatementCompleteEvent;
                if (handlers != null)
                {
                    handlers(sender, args);
                }
            };
        }

        public DatabaseType GetDatabaseType()
        {
            return this.worker.DatabaseType;
        }

        public long GetDatabaseSize()
        {
            return this.worker.GetDatabaseSize();
        }

        /// <summary>
        /// For each current table also present in the new schema, its change count is multiplied by
        /// its row count; each table only in the current schema adds 1, and each table only in the
        /// new schema adds 1. Example: one table with 2 changes and 1,000 rows, one dropped table
        /// and one new table give 2,000 + 1 + 1 = 2,002.
        /// </summary>
        public long GetDatabaseChangeCount(DbSchema newschema, DbSchema currentschema)
        {
            long changecount = 0;

            foreach (DbSchema.DbTable oldtable in currentschema.Tables)
            {
                DbSchema.DbTable newtable = newschema.Tables.GetTableByName(oldtable.TableName);
                if (newtable != null)
                {
                    // Convert.ToInt64 makes the multiplication below use long arithmetic.
                    long tablechanges = Convert.ToInt64(oldtable.GetChangeCount(newtable));
                    if (tablechanges > 0)
                    {
                        // Rows are counted only for tables that actually change, passing fast =
                        // true to the worker.
                        long rowcount = this.worker.CountTableRows(oldtable, true);
                        changecount += (tablechanges * rowcount);
                    }
                }
                else
                {
                    changecount++;
                }
            }

            // Contains matches by table name, so a new table adds 1 only when no current table has
            // that name.
            changecount += newschema.Tables.Count(t => !currentschema.Tables.Contains(t.TableName));

            return changecount;
        }

        public long GetDatabaseChangeCount(DbSchema newschema)
        {
            DbSchema currentschema = this.worker.GetSchemaFromConnection();
            return GetDatabaseChangeCount(newschema, currentschema);
        }

        /// <summary>
        /// Returns false when any matching VARCHAR/NVARCHAR column is being shortened and holds
        /// longer data. Every offending row raises DataLengthExceedsLimitEvent, so listeners see
        /// all conflicts instead of just the first.
        /// </summary>
        public bool CheckDatabaseDataLengths(DbSchema newschema, DbSchema currentschema)
        {
            bool ok = true;
            ForEachMatchingTableColumn(newschema, currentschema, (newtable, newcolumn, oldtable, oldcolumn) =>
                {
                    if (newColumnShorterThanOldColumn(newcolumn, oldcolumn))
                    {
                        IDataReader reader = this.worker.GetRecordsExceedingDataLength(oldtable, oldcolumn, newcolumn.CharLen);
                        // All rows are copied into lists and the reader is closed before any event
                        // handler runs.
                        List<List<KeyValuePair<string, string>>> rows = getRowsFromDataReader(reader);
                        reader.Close();

                        if (rows.Count > 0)
                        {
                            ok = false;

                            foreach (List<KeyValuePair<string, string>> record in rows)
                            {
                                // The key comparison is case-sensitive; if no field carries the
                                // column's name, Find returns a default pair and the event
                                // receives a null value.
                                KeyValuePair<string, string> field = record.Find(new Predicate<KeyValuePair<string, string>>(kvp => kvp.Key.Equals(oldcolumn.Name)));
                                OnDataLengthExceedsLimit(newtable, newcolumn, field.Value, record);
                            }
                        }
                    }
                });

            return ok;
        }

        public bool CheckDatabaseDataLengths(DbSchema newschema)
        {
            DbSchema currentschema = this.worker.GetSchemaFromConnection();
            return CheckDatabaseDataLengths(newschema, currentschema);
        }

        /// <summary>
        /// Asks the worker only a yes/no question per shortened column and throws
        /// ApplicationException at the first conflict, naming the table, the column and the new
        /// length; it returns normally when nothing conflicts.
        /// </summary>
        public void CheckDatabaseDataLengthsFast(DbSchema newschema, DbSchema currentschema)
        {
            ForEachMatchingTableColumn(newschema, currentschema, (newtable, newcolumn, oldtable, oldcolumn) =>
                {
                    if (newColumnShorterThanOldColumn(newcolumn, oldcolumn) && this.worker.AnyRecordsExceedDataLength(oldtable, oldcolumn, newcolumn.CharLen))
                    {
                        throw new ApplicationException(string.Format("Found data that exceeds new column length ({2}) in column {0}.{1}", oldtable.TableName, oldcolumn.Name, newcolumn.CharLen));
                    }
                });
        }

        public void CheckDatabaseDataLengthsFast(DbSchema newschema)
        {
            DbSchema currentschema = this.worker.GetSchemaFromConnection();
            CheckDatabaseDataLengthsFast(newschema, currentschema);
        }

        /// <summary>
        /// The result is whatever the worker's TruncateColumnData reports.
        /// </summary>
        public bool FixDatabaseDataLength(DbSchema.DbTable table, DbSchema.DbTableColumn column, string recordid, string columnvalue, int maxlen)
        {
            return this.worker.TruncateColumnData(table, column, recordid, columnvalue, maxlen);
        }

        /// <summary>
        /// Each row becomes a list of column name/value pairs in reader order; database nulls
        /// become an empty string and other values their ToString text. A reader with no rows
        /// yields an empty list.
        /// </summary>
        private List<List<KeyValuePair<string, string>>> getRowsFromDataReader(IDataReader reader)
        {
            List<List<KeyValuePair<string, string>>> rows = new List<List<KeyValuePair<string, string>>>();

            while (reader.Read())
            {
                List<KeyValuePair<string, string>> record = new List<KeyValuePair<string, string>>();

                for (int i = 0; i < reader.FieldCount; i++)
                {
                    record.Add(new KeyValuePair<string, string>(reader.GetName(i), reader.IsDBNull(i) ? string.Empty : reader.GetValue(i).ToString()));
                }

                rows.Add(record);
            }

            return rows;
        }

        /// <summary>
        /// Walks the new schema, so columns that exist only in the current database are never
        /// visited. TableColumnCheckEvent fires for every new column, even when no match is found.
        /// </summary>
        private void ForEachMatchingTableColumn(DbSchema newschema, DbSchema currentschema, MatchingTableColumnAction action)
        {
            foreach (DbSchema.DbTable newtable in newschema.Tables)
            {
                foreach (DbSchema.DbTableColumn newcolumn in newtable.Columns)
                {
                    OnTableColumnCheck(newtable, newcolumn);
                    DbSchema.DbTable oldtable = currentschema.Tables.GetTableByName(newtable.TableName);
                    if (oldtable != null)
                    {
                        DbSchema.DbTableColumn oldcolumn = oldtable.Columns.GetColumnByName(newcolumn.Name);
                        if (oldcolumn != null)
                        {
                            action(newtable, newcolumn, oldtable, oldcolumn);
                        }
                    }
                }
            }
        }

        private delegate void MatchingTableColumnAction(DbSchema.DbTable newtable, DbSchema.DbTableColumn newcolumn, DbSchema.DbTable oldtable, DbSchema.DbTableColumn oldcolumn);

        /// <summary>
        /// True only when both columns are VARCHAR or NVARCHAR, in any mix, and the new CharLen is
        /// strictly smaller: NVARCHAR(100) to VARCHAR(50) gives true, VARCHAR(50) to VARCHAR(50)
        /// gives false, and any other type gives false.
        /// </summary>
        private bool newColumnShorterThanOldColumn(DbSchema.DbTableColumn newcol, DbSchema.DbTableColumn oldcol)
        {
            if((newcol.ColumnType == DbSchema.DbTableColumnType.VARCHAR || newcol.ColumnType == DbSchema.DbTableColumnType.NVARCHAR)
                && (oldcol.ColumnType == DbSchema.DbTableColumnType.VARCHAR || oldcol.ColumnType == DbSchema.DbTableColumnType.NVARCHAR)
                && newcol.CharLen < oldcol.CharLen)
            {
                return true;
            }
            return false;
        }
    }
}
