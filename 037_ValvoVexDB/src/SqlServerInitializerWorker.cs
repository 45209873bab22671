/*
 * Reads a SQL Server database's live schema into a DbSchema and brings tables in line with a
 * target schema, by building T-SQL text that goes through the base class's DoExecuteQuery and
 * DoReadQuery. UpdateTable counts the changes between old and new table and either alters the
 * table in place or, when estimated rows times changes exceed an option, builds a suffixed copy,
 * copies rows, checks the counts, swaps names and drops the archive. The doexec flag, the
 * connection and the Options set in the constructor are shared by these paths. Type-mapping
 * helpers turn SQL type names into the column-type enum when reading and back into SQL type text
 * when writing.
 */
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Text.RegularExpressions;

namespace ValvoVex.DB
{
    /// <summary>
    /// SQL Server database initializer/updater.
    /// </summary>
    internal class SqlServerInitializerWorker : DatabaseInitializerWorker
    {
        /// <summary>
        /// Appended to the table and primary key names while the replacement table is built during
        /// a copy-and-flip update, so they don't clash with the live objects; it is stripped again
        /// by length once the flip is done.
        /// </summary>
        public const string NEW_OBJECT_SUFFIX = "_MOVEITDBNEW";
        /// <summary>
        /// Appended to the live table and its primary key names just before the replacement takes
        /// over the original name; the archived table is dropped afterwards.
        /// </summary>
        public const string OLD_OBJECT_SUFFIX = "_MOVEITDBOLD";

        /// <summary>
        /// Option key for the threshold UpdateTable compares with estimated rows times change
        /// count; above it the table is rebuilt by copy-and-flip instead of altered in place.
        /// </summary>
        public const string OPTION_MAX_DIRECT_UPDATE_CHANGES = "MaxDirectUpdateChanges";
        private const int DEFAULT_MAX_DIRECT_UPDATE_CHANGES = 5000000;

        /// <summary>
        /// Option key for how many identity values each INSERT pass covers in CopyRowsIdentity.
        /// </summary>
        public const string OPTION_BATCH_DATA_COPY_RECORDS = "BatchDataCopyRecords";
        private const int DEFAULT_BATCH_DATA_COPY_RECORDS = 100000;

        public SqlServerInitializerWorker(IDbConnection conn) : base(conn)
        {
            // Defaults are registered here so GetIntOption finds a value even when nothing else
            // sets these keys.
            Options.Add(OPTION_MAX_DIRECT_UPDATE_CHANGES, DEFAULT_MAX_DIRECT_UPDATE_CHANGES);
            Options.Add(OPTION_BATCH_DATA_COPY_RECORDS,   DEFAULT_BATCH_DATA_COPY_RECORDS);
        }

        ////

        public override DatabaseType DatabaseType => DatabaseType.SqlServer;

        ////

        public override void DropTable(string tablename, bool ifExists)
        {
            // Without ifExists the drop is issued unconditionally, and SQL Server raises an error
            // if the table is missing.
            bool dodrop = !ifExists;
            if (ifExists)
            {
                // Any row from INFORMATION_SCHEMA for the current database means the table exists.
                using (var rdr = DoReadQuery("SELECT 1 FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_CATALOG='{0}' AND TABLE_NAME='{1}'", conn.Database, tablename))
                {
                    dodrop = rdr.Read();
                }
            }

            if (dodrop)
            {
                DoExecuteQuery(string.Empty, "DROP TABLE {0}", EscapeName(tablename));
            }
        }

        public override void ClearTable(string tablename)
        {
            // TRUNCATE removes all rows at once and resets any identity seed.
            DoExecuteQuery(tablename, "TRUNCATE TABLE {0}", EscapeName(tablename));
        }

        ////

        public override void CreateTable(DbSchema.DbTable table)
        {
            // The public path always creates nonclustered indices with the table; only
            // copy-and-flip passes true to defer them.
            CreateTable(table, false);
        }

        private void CreateTable(DbSchema.DbTable table, bool skipNonclusteredIndices)
        {
            // The table and its indices go to the server as one batch.
            DoExecuteQuery(table.TableName, MakeTableCreateStatement(table, skipNonclusteredIndices));
        }

        public override bool UpdateTable(DbSchema.DbTable oldtable, DbSchema.DbTable newtable)
        {
            bool doupdate = false;

            // The change count is converted to long so the product with the row count below is
            // computed in 64 bits.
            long changecount = System.Convert.ToInt64(oldtable.GetChangeCount(newtable));
            if (changecount > 0)
            {
                // The fast metadata row count drives the choice: with the default 5,000,000, a
                // 200,000-row table with 30 changes gives 6,000,000 and is copied and flipped,
                // while 100,000 rows with the same changes gives 3,000,000 and is altered
                // directly.
                doupdate = true;

                // if updating would be too expensive, just create a copy and flip to it
                if (CountTableRows(oldtable, true) * changecount > GetIntOption(OPTION_MAX_DIRECT_UPDATE_CHANGES, DEFAULT_MAX_DIRECT_UPDATE_CHANGES))
                {
                    UpdateTableCopyFlip(oldtable, newtable);
                }
                else
                {
                    UpdateTableDirect(oldtable, newtable);
                }
            }

            // True whenever any change was found, whichever path applied it.
            return doupdate;
        }

        // should only be called by UpdateTable
        private void UpdateTableDirect(DbSchema.DbTable oldtable, DbSchema.DbTable newtable)
        {
            // update columns
            foreach (var newtablecol in newtable.Columns)
            {
                // Only columns in newtable are visited; a column present only in oldtable is left
                // in place here.
                if (oldtable.Columns.Contains(newtablecol.Name))
                {
                    var oldtablecol = oldtable.Columns.GetColumnByName(newtablecol.Name);
                    // Matched columns with equal definitions produce no statement.
                    if (!oldtablecol.Equals(newtablecol))
                    {
                        // Statements for one column are collected in order and run as a single
                        // batch, so drops come before ALTER COLUMN and the default re-add.
                        var altercolstmts = new List<string>();

                        // if necessary, drop conflicting indices first
                        if (oldtablecol.ColumnType != newtablecol.ColumnType || oldtablecol.AllowNull != newtablecol.AllowNull
                            || (oldtablecol.ColumnType == DbSchema.DbTableColumnType.VARCHAR || oldtablecol.ColumnType == DbSchema.DbTableColumnType.NVARCHAR)
                            && oldtablecol.CharLen != newtablecol.CharLen)
                        {
                            // SQL Server refuses ALTER COLUMN on a column an index or key depends
                            // on, so type, nullability or length changes first drop every index
                            // containing it; && binds tighter than ||, so the length test applies
                            // only to VARCHAR and NVARCHAR columns.
                            var oldtablecolconflictingindices = oldtable.Indexes.FindIndexesContainingColumn(oldtablecol.Name);
                            foreach (var index in oldtablecolconflictingindices)
                            {
                                // Removing the index from oldtable makes the index loop below
                                // treat it as missing and recreate it from newtable after the
                                // column change.
                                oldtable.Indexes.Remove(index);

                                // A primary key is a constraint and is dropped through ALTER
                                // TABLE; other indices go through DROP INDEX table.index.
                                if (index.IsPrimary)
                                {
                                    altercolstmts.Add(string.Format("ALTER TABLE {0} DROP CONSTRAINT {1}",
                                        EscapeName(oldtable.TableName), EscapeName(index.Name)));
                                }
                                else
                                {
                                    altercolstmts.Add(string.Format("DROP INDEX {0}.{1}",
                                        EscapeName(oldtable.TableName), EscapeName(index.Name)));
                                }
                            }
                            
                            // if necessary, drop default constraint before altering column
                            var defaultconstraintname = GetDefaultConstraintNameForColumn(oldtable, oldtablecol);
                            // A default constraint also blocks ALTER COLUMN, so it is dropped
                            // first.
                            if (!string.IsNullOrEmpty(defaultconstraintname))
                            {
                                // Clearing the in-memory default also makes the default check
                                // below see a difference whenever the new column has a default, so
                                // it is added back after the alter.
                                oldtablecol.DefaultValue = null; // used by MakeColumnShortDefinitionStatement
                                altercolstmts.Add(string.Format("ALTER TABLE {0} DROP CONSTRAINT {1}",
                                    EscapeName(oldtable.TableName), EscapeName(defaultconstraintname)));
                            }

                            // alter the column
                            altercolstmts.Add(string.Format("ALTER TABLE {0} ALTER COLUMN {1}",
                                    EscapeName(oldtable.TableName), MakeColumnShortDefinitionStatement(newtablecol)));
                        }

                        // update the default constraint value if necessary
                        if (oldtablecol.DefaultValue != newtablecol.DefaultValue)
                        {
                            // This lookup reads the live server, where a constraint queued for
                            // dropping above still exists, so the same name can come back here.
                            var defaultconstraintname = GetDefaultConstraintNameForColumn(oldtable, oldtablecol);

                            if (!string.IsNullOrEmpty(defaultconstraintname))
                            {
                                // alter table drop constraint
                                string stmt = string.Format("ALTER TABLE {0} DROP CONSTRAINT {1}",
                                        EscapeName(oldtable.TableName), EscapeName(defaultconstraintname));

                                // in case we dropped one earlier
                                if (!altercolstmts.Contains(stmt))
                                {
                                    // Skipping a duplicate keeps the same constraint from being
                                    // dropped twice in one batch, which the server would reject.
                                    altercolstmts.Add(stmt);
                                }
                            }

                            // alter table add default
                            altercolstmts.Add(string.Format("ALTER TABLE {0} ADD DEFAULT ({1}) FOR {2}",
                                    EscapeName(oldtable.TableName), (null == newtablecol.DefaultValue ? "NULL" : "'" + newtablecol.DefaultValue + "'"),
                                    EscapeName(newtablecol.Name)));
                        }

                        // Example: an NVARCHAR length change on an indexed column with a default
                        // yields DROP INDEX, DROP CONSTRAINT, ALTER COLUMN and ADD DEFAULT, joined
                        // by semicolons and newlines.
                        string altercol = string.Join(";" + System.Environment.NewLine, altercolstmts);
                        DoExecuteQuery(oldtable.TableName, altercol);
                    }
                }
                else
                {
                    // A column only in newtable is added with its full definition, including
                    // IDENTITY or DEFAULT as applicable.
                    string addcol = string.Format(
                            "ALTER TABLE {0} ADD {1}",
                            EscapeName(oldtable.TableName), MakeColumnFullDefinitionStatement(newtablecol)
                        );
                    DoExecuteQuery(oldtable.TableName, addcol);
                }
            }

            // update indices
            foreach (var newtableindex in newtable.Indexes)
            {
                // Reset per index so text from the previous index is never reused.
                string stmt = string.Empty;

                if (oldtable.Indexes.Contains(newtableindex.Name))
                {
                    var oldtableindex = oldtable.Indexes.GetIndexByName(newtableindex.Name);
                    // A changed index under the same name is dropped and recreated in one batch
                    // against the already altered columns.
                    if (!oldtableindex.Equals(newtableindex, true))
                    {
                        // delete old index first
                        if (oldtableindex.IsPrimary)
                        {
                            stmt = string.Format("ALTER TABLE {0} DROP CONSTRAINT {1};",
                                EscapeName(oldtable.TableName), EscapeName(oldtableindex.Name)) + System.Environment.NewLine;
                        }
                        else
                        {
                            stmt = string.Format("DROP INDEX {0}.{1};",
                                EscapeName(oldtable.TableName), EscapeName(oldtableindex.Name)) + System.Environment.NewLine;
                        }

                        stmt += MakeIndexCreateStatement(oldtable, newtableindex);
                        DoExecuteQuery(oldtable.TableName, stmt);
                    }
                }
                else
                {
                    // A table holds at most one primary key, so adding a new one first drops
                    // whichever primary exists under another name.
                    if (newtableindex.IsPrimary)
                    {
                        // check for existing primary
                        foreach (var oldtableindex in oldtable.Indexes)
                        {
                            if (oldtableindex.IsPrimary)
                            {
                                stmt = string.Format("ALTER TABLE {0} DROP CONSTRAINT {1};",
                                    EscapeName(oldtable.TableName), EscapeName(oldtableindex.Name)) + System.Environment.NewLine;

                                // The break right after Remove stops enumerating the collection
                                // that was just modified.
                                oldtable.Indexes.Remove(oldtableindex);
                                break;
                            }
                        }
                    }

                    // New indices, including ones dropped above for column changes, are created
                    // here.
                    stmt += MakeIndexCreateStatement(oldtable, newtableindex);
                    DoExecuteQuery(oldtable.TableName, stmt);
                }
            }
        }

        ////

        // updates a table by data copy and flip if necessary
        // should only be called by UpdateTable
        private void UpdateTableCopyFlip(DbSchema.DbTable oldtable, DbSchema.DbTable newtable)
        {
            // create the new table with temporary name

            newtable.TableName += NEW_OBJECT_SUFFIX;
            // Primary key names get the suffix too because constraint names must be unique within
            // the schema, whereas nonclustered index names only need to be unique per table.
            foreach (var index in newtable.Indexes.Where(i => i.IsPrimary))
            {
                index.Name += NEW_OBJECT_SUFFIX;
            }
            // Only the primary key is created with the table; nonclustered indices wait until the
            // copy has been verified.
            CreateTable(newtable, true);

            // copy the data

            if (newtable.Columns.Any(c => c.AutoIncrement))
            {
                // Identity columns need IDENTITY_INSERT and explicit values so copied rows keep
                // their ids.
                CopyRowsIdentity(oldtable, newtable);
            }
            else
            {
                // easy, just use a selectall insert
                CopyRowsNonIdentity(oldtable, newtable);
            }

            // Counts stay zero when doexec is false, so the equality check passes and the
            // remaining steps still go through DoExecuteQuery.
            long oldtablerows = 0, newtablerows = 0;
            if (doexec)
            {
                // Exact COUNT_BIG counts are used here, not the fast metadata estimate, because
                // they verify the copy.
                oldtablerows = CountTableRows(oldtable, false);
                newtablerows = CountTableRows(newtable, false);
            }

            // make sure the data for the new table was copied correctly
            if (oldtablerows == newtablerows)
            {
                // create nonclustered indices on new table

                foreach (var index in newtable.Indexes.Where(IsNonClusteredIndex))
                {
                    // Nonclustered indices are built on the suffixed table before it takes the
                    // original name.
                    DoExecuteQuery(newtable.TableName, MakeIndexCreateStatement(newtable, index));
                }

                // rename the old table to archive it

                string oldtablearchivename = oldtable.TableName + OLD_OBJECT_SUFFIX;
                // Renaming the live table and its primary keys frees the original names; sp_rename
                // names an index as table.index.
                RenameTable(oldtable.TableName, oldtablearchivename);
                foreach (var index in oldtable.Indexes.Where(i => i.IsPrimary))
                {
                    RenameIndex(string.Format("{0}.{1}", oldtablearchivename, index.Name), index.Name + OLD_OBJECT_SUFFIX);
                }

                // rename the new table to make it the active one

                RenameTable(newtable.TableName, oldtable.TableName);
                // Keeps the schema object in step with the renamed table before its primary key
                // names are adjusted.
                newtable.TableName = oldtable.TableName;

                // update index objects for consistency

                foreach (var index in newtable.Indexes.Where(i => i.IsPrimary))
                {
                    // Strips the suffix by length: a key named PK_T plus NEW_OBJECT_SUFFIX becomes
                    // PK_T again, the name just freed from the archived table.
                    string newname = index.Name.Substring(0, index.Name.Length - NEW_OBJECT_SUFFIX.Length);
                    RenameIndex(string.Format("{0}.{1}", newtable.TableName, index.Name), newname);

                    index.Name = newname;
                }

                // delete old table once successfully archived
                DropTable(oldtablearchivename, false);

                // refresh the schema
                oldtable.PopulateFromTable(newtable);
            }
            else
            {
                // On a count mismatch the copy is dropped and the old table, never renamed, stays
                // live; the name is restored before the exception reports both counts.
                DropTable(newtable.TableName, false);
                newtable.TableName = oldtable.TableName;

                throw new System.ApplicationException(string.Format("Error creating copy of table {0}: new table row count ({1}) does not match old table row count ({2}).", oldtable.TableName, newtablerows, oldtablerows));
            }
        }

        private void CopyRowsIdentity(DbSchema.DbTable oldtable, DbSchema.DbTable newtable)
        {
            // Only the first auto-increment column drives the id-range batching.
            var autoincrcol = newtable.Columns.First(c => c.AutoIncrement);
            // Holds every column present in both tables, in oldtable's order, used for both the
            // INSERT and SELECT lists.
            var autoincrkeys = oldtable.Columns.Where(c => newtable.Columns.Contains(c.Name)).Select(c => EscapeName(c.Name)).ToList();
            // Batches by identity value, not row count: with batch size 100000 and old ids
            // 1..250000, passes cover 1..100001, 100002..200002 and 200003..300003, since each
            // upper bound is inclusive. Gaps make some passes smaller. If the new table already
            // holds higher ids, copying resumes after them. An empty old table gives NULL bounds,
            // so the loop body never runs.
            string cmd = string.Format(@"SET IDENTITY_INSERT {0} ON

DECLARE @FirstOldID [bigint], @LastNewID [bigint], @StartID [bigint], @LastID [bigint], @EndID [bigint]
SELECT @FirstOldID = MIN({2}) FROM {1}
SELECT @LastNewID = ISNULL(MAX({2}),0) FROM {0}
SELECT @StartID = CASE WHEN @LastNewID > @FirstOldID THEN @LastNewID + 1 ELSE @FirstOldID END
SELECT @LastID = MAX({2}) FROM {1}

WHILE @StartID <= @LastID
BEGIN
    SET @EndID = @StartID + {4}

    INSERT INTO {0} ({3})
    SELECT {3} FROM {1}
    WHERE {2} BETWEEN @StartID AND @EndId

    SET @StartID = @EndID + 1
END

SET IDENTITY_INSERT {0} OFF",
                    EscapeName(newtable.TableName), EscapeName(oldtable.TableName), EscapeName(autoincrcol.Name), string.Join(",", autoincrkeys), GetIntOption(OPTION_BATCH_DATA_COPY_RECORDS, DEFAULT_BATCH_DATA_COPY_RECORDS));
            DoExecuteQuery(newtable.TableName, cmd);
        }

        private void CopyRowsNonIdentity(DbSchema.DbTable oldtable, DbSchema.DbTable newtable)
        {
            // Columns only in oldtable are left out; columns only in newtable receive their
            // defaults.
            var keys = oldtable.Columns.Where(c => newtable.Columns.Contains(c.Name)).Select(c => EscapeName(c.Name)).ToList();
            DoExecuteQuery(newtable.TableName, "INSERT INTO {0} ({1}) SELECT {1} FROM {2}", EscapeName(newtable.TableName), string.Join(",", keys), EscapeName(oldtable.TableName));
        }

        ////

        public override void DropTableElements(DbSchema.DbTable table, ICollection<DbSchema.DbTableElement> elements)
        {
            // Primary keys, default constraints and columns collect into one ALTER TABLE DROP
            // list; other indices into one DROP INDEX list.
            var fullcmd = new List<string>();
            var indcmd  = new List<string>();

            // The exact GetType comparison means elements of a subclass of DbTableIndex or
            // DbTableColumn match neither filter.
            foreach (var index in elements.Where(e => e.GetType() == typeof(DbSchema.DbTableIndex)).Select(e => ((DbSchema.DbTableIndex)e)))
            {
                if (index.IsPrimary)
                {
                    fullcmd.Add(string.Format("CONSTRAINT {0}", EscapeName(index.Name)));
                }
                else
                {
                    indcmd.Add(string.Format("{0}.{1}", EscapeName(table.TableName), EscapeName(index.Name)));
                }
            }

            foreach (var column in elements.Where(e => e.GetType() == typeof(DbSchema.DbTableColumn)).Select(e => ((DbSchema.DbTableColumn)e)))
            {
                // A column's default constraint must go before the column itself, so it is listed
                // ahead of it in the same DROP.
                string defaultconstraintname = GetDefaultConstraintNameForColumn(table, column);
                // Comparing with string.Empty works because the lookup returns that when no
                // default exists.
                if (defaultconstraintname != string.Empty)
                {
                    fullcmd.Add(string.Format("CONSTRAINT {0}", EscapeName(defaultconstraintname)));
                }

                fullcmd.Add(string.Format("COLUMN {0}", EscapeName(column.Name)));
            }

            // The DROP INDEX batch runs first so no index still references a column dropped by the
            // ALTER TABLE that follows.
            if (indcmd.Count > 0)
            {
                string stmt = "DROP INDEX " + string.Join(", ", indcmd);
                DoExecuteQuery(table.TableName, stmt);
            }

            if (fullcmd.Count > 0)
            {
                // Example: ALTER TABLE [T] DROP CONSTRAINT [PK], CONSTRAINT [DF_x], COLUMN [x].
                string stmt = string.Format("ALTER TABLE {0} DROP {1}", EscapeName(table.TableName), string.Join(", ", fullcmd));
                DoExecuteQuery(table.TableName, stmt);
            }
        }

        ////

        public override long CountTableRows(DbSchema.DbTable table, bool fast = false)
        {
            string query;

            // Fast mode sums partition statistics for the heap (index_id 0) or clustered index
            // (index_id 1) without scanning, matching the table by name only; otherwise an exact
            // COUNT_BIG scan runs.
            if (fast)
            {
                query = string.Format(
@"SELECT SUM(stats.row_count)
FROM sys.tables AS tables
LEFT JOIN sys.dm_db_partition_stats AS stats ON tables.object_id=stats.object_id
WHERE tables.name='{0}'
AND stats.index_id < 2
GROUP BY stats.object_id", table.TableName);
            }
            else
            {
                query = string.Format("SELECT COUNT_BIG(*) FROM {0}", EscapeName(table.TableName));
            }
            
            using (var r = DoReadQuery(query))
            {
                if (r.Read())
                {
                    return r.GetInt64(0);
                }
            }

            // Zero when the query yields no row, as for a name that fast mode doesn't find.
            return 0;
        }

        public override long GetDatabaseSize()
        {
            long dbsize = -1;
            // sys.database_files reports size in 8 KB pages and type 0 selects data files only, so
            // 1280 pages times 8192 gives 10,485,760 bytes.
            var r = DoReadQuery("SELECT SUM(CAST(size AS BIGINT)) * 8192 AS DatabaseSize FROM sys.database_files WHERE type=0");
            if (r.Read())
            {
                dbsize = r.GetInt64(0);
            }
            r.Close();

            // Stays -1 when no row came back.
            return dbsize;
        }

        ////

        private void RenameTable(string curTableName, string newTableName)
        {
            RenameObject(curTableName, newTableName);
        }

        private void RenameIndex(string curIndexName, string newIndexName)
        {
            RenameObject(curIndexName, newIndexName, "INDEX");
        }

        private void RenameObject(string curObjectName, string newObjectName, string objectType = "")
        {
            // Names go unbracketed inside quoted sp_rename arguments; an index is passed as
            // table.index together with the INDEX type argument.
            string cmd = string.Format("EXEC sp_rename '{0}', '{1}'", curObjectName, newObjectName);

            if (!string.IsNullOrEmpty(objectType))
            {
                cmd += string.Format(", '{0}'", objectType);
            }

            DoExecuteQuery(string.Empty, cmd);
        }

        ////

        public override void ApplySchemaVersion(DbSchema schema)
        {
            // should only ever have one row
            ClearTable(DbSchema.DbSchemaTable.SchemaTableName);

            // The version is written as a bare number and CURRENT_TIMESTAMP unquoted, so the
            // server supplies the update time.
            string query = string.Format
                (
                    "INSERT INTO {0} ({1}, {2}) VALUES ({3}, {4})",
                    EscapeName(DbSchema.DbSchemaTable.SchemaTableName),
                    EscapeName(DbSchema.DbSchemaTable.VersionColumnName),
                    EscapeName(DbSchema.DbSchemaTable.LastUpdateColumnName),
                    schema.Version,
                    "CURRENT_TIMESTAMP"
                );

            DoExecuteQuery(string.Empty, query);
        }

        public override void RunPostUpdateActions(DbSchema schema)
        {
            // update read-committed snapshot isolation if needed
            if (schema.HasOptionEqualTo("EnableReadCommittedSnapshot", "true"))
            {
                // Reads the current database's read-committed-snapshot flag.
                IDataReader r = DoReadQuery("SELECT is_read_committed_snapshot_on FROM sys.databases WHERE name='{0}';", conn.Database);
                try
                {
                    if (r.Read())
                    {
                        bool rcsmode = r.GetBoolean(0);
                        // The reader is closed before the ALTER because a SqlClient connection
                        // normally cannot run another command while a reader is open on it.
                        r.Close();

                        if (!rcsmode)
                        {
                            // NO_WAIT makes the ALTER fail at once instead of waiting when other
                            // connections block it; such a failure, like a missing row, ends in
                            // the catch below and is discarded.
                            DoExecuteQuery(string.Empty, "ALTER DATABASE {0} SET READ_COMMITTED_SNAPSHOT ON WITH NO_WAIT", EscapeName(conn.Database));
                        }
                    }
                    else { throw new System.Exception(); }
                }
                catch (System.Exception)
                {
                    // ignore this error
                }
                finally
                {
                    r.Close();
                }
            }
        }

        public override DbSchema GetSchemaFromConnection()
        {
            string query;

            // create/update schema object
            DbSchema currentschema = new DbSchema();
            // The database name also serves as the TABLE_CATALOG filter below.
            currentschema.Name = conn.Database;

            // get version info from schema table

            currentschema.Version = 1; // assume v1

            // A SqlException, such as when the schema table does not exist yet, leaves Version at
            // 1; with several rows the last one read wins.
            try
            {
                query = string.Format("SELECT {0} FROM {1}",
                    EscapeName(DbSchema.DbSchemaTable.VersionColumnName),
                    EscapeName(DbSchema.DbSchemaTable.SchemaTableName));

                IDataReader rdr = DoReadQuery(query);
                while (rdr.Read())
                {
                    // SQL Server may or may not return a short (unclear)
                    System.TypeCode typecode = System.Type.GetTypeCode(rdr.GetFieldType(0));
                    // The field type is checked first so the version reads correctly whether it
                    // comes back as Int16 or Int32.
                    if (typecode == System.TypeCode.Int16)
                    {
                        currentschema.Version = System.Convert.ToInt32(rdr.GetInt16(0));
                    }
                    else
                    {
                        currentschema.Version = rdr.GetInt32(0);
                    }
                }
                rdr.Close();
            }
            catch (SqlException) { }

            // load base tables

            query = string.Format("SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_CATALOG='{0}' AND TABLE_TYPE = 'BASE TABLE' ORDER BY TABLE_NAME ASC", currentschema.Name);
            
            // Only base tables, not views, are loaded, in name order.
            IDataReader rdr2 = DoReadQuery(query);
            while (rdr2.Read())
            {
                currentschema.Tables.Add(rdr2.GetString(0));
            }
            rdr2.Close();

            ////

            // load columns
            foreach (DbSchema.DbTable currenttable in currentschema.Tables)
            {
                // Per table, columns are read in column_id order with type name, byte length,
                // nullability, default definition text and identity flag.
                query = string.Format(
@"SELECT
    sys.columns.name AS column_name,
    sys.systypes.name AS data_type,
    sys.columns.max_length,
    sys.columns.is_nullable,
    sys.default_constraints.definition AS defaultvalue,
    sys.columns.is_identity
FROM sys.tables
LEFT JOIN sys.columns ON sys.tables.object_id=sys.columns.object_id
LEFT JOIN sys.systypes ON sys.columns.system_type_id=sys.systypes.xtype AND sys.columns.user_type_id=sys.systypes.xusertype
LEFT JOIN sys.default_constraints ON sys.columns.default_object_id=sys.default_constraints.object_id
WHERE sys.tables.name='{0}'
ORDER BY sys.columns.column_id", currenttable.TableName);

                rdr2 = DoReadQuery(query);
                while (rdr2.Read())
                {
                    // max_length is a smallint in bytes and is -1 for max types, which the type
                    // mapper turns into TEXT or NTEXT.
                    int chlen = System.Convert.ToInt32(rdr2.GetInt16(2));

                    var curcol = new DbSchema.DbTableColumn(rdr2.GetString(0))
                    {
                        CharLen = chlen,
                        ColumnType = GetDataTypeEnumFromStringAndSize(rdr2.GetString(1), chlen),
                        AllowNull = rdr2.GetBoolean(3),
                        DefaultValue = rdr2.IsDBNull(4) ? null : GetDefaultValueFromString(rdr2.GetString(4)),
                        AutoIncrement = rdr2.GetBoolean(5)
                    };

                    if (curcol.ColumnType == DbSchema.DbTableColumnType.NVARCHAR)
                    {
                        // nvarchar uses two bytes per character, so max_length 100 becomes CharLen
                        // 50; NTEXT columns keep -1.
                        curcol.CharLen = (curcol.CharLen / 2);
                    }

                    currenttable.Columns.Add(curcol);
                }
                rdr2.Close();

                // load indices

                query = string.Format(
@"SELECT
    sys.indexes.name as index_name,
    sys.columns.name as column_name,
    sys.indexes.is_unique,
    sys.indexes.is_primary_key,
    sys.index_columns.is_included_column
FROM sys.tables
LEFT JOIN sys.indexes ON sys.tables.object_id=sys.indexes.object_id
LEFT JOIN sys.index_columns ON sys.indexes.object_id=sys.index_columns.object_id AND sys.indexes.index_id=sys.index_columns.index_id
LEFT JOIN sys.columns ON sys.index_columns.object_id=sys.columns.object_id AND sys.index_columns.column_id=sys.columns.column_id
WHERE sys.tables.name='{0}'
ORDER BY sys.indexes.index_id,(CASE WHEN sys.index_columns.key_ordinal > 0 THEN sys.index_columns.key_ordinal ELSE sys.index_columns.index_column_id END)", currenttable.TableName);
                
                // Rows arrive grouped by index_id, key columns ordered by key_ordinal and included
                // columns by index_column_id; a heap contributes an unnamed index_id 0 row.
                rdr2 = DoReadQuery(query);

                // Holds the index being assembled; each change of name in the row stream closes it
                // and starts the next.
                DbSchema.DbTableIndex curindex = null;
                while (rdr2.Read())
                {
                    if (null == curindex)
                    {
                        // skip rows without an index name until the first named index
                        if (rdr2.IsDBNull(0))
                        {
                            // Unnamed rows before the first index, such as the heap row or the
                            // single row of a table without indices, are skipped.
                            continue;
                        }

                        // otherwise, create a new idx
                        curindex = new DbSchema.DbTableIndex(rdr2.GetString(0));
                    }
                    else
                    {
                        // finish off the processing of the index
                        if (curindex.Name != rdr2.GetString(0))
                        {
                            currenttable.Indexes.Add(curindex);
                            curindex = new DbSchema.DbTableIndex(rdr2.GetString(0));
                        }
                    }

                    // Each row adds one column with its included flag; IsUnique and IsPrimary are
                    // set from every row, and all rows of one index carry the same values.
                    curindex.Columns.Add(rdr2.GetString(1), rdr2.GetBoolean(4));
                    curindex.IsUnique = rdr2.GetBoolean(2);
                    curindex.IsPrimary = rdr2.GetBoolean(3);
                }
                rdr2.Close();

                // add remaining index to table if there is one
                if (null != curindex)
                {
                    // The last index has no following name change, so it is added after the loop.
                    currenttable.Indexes.Add(curindex);
                }
            }

            return currentschema;
        }

        ////

        public override IDataReader GetRecordsExceedingDataLength(DbSchema.DbTable table, DbSchema.DbTableColumn column, int maxlen)
        {
            // The open reader goes to the caller, who must close it; LEN ignores trailing spaces,
            // so padding alone does not count toward maxlen.
            return DoReadQuery("SELECT * FROM {0} WHERE LEN({1}) > {2}", EscapeName(table.TableName), EscapeName(column.Name), maxlen.ToString());
        }

        public override bool AnyRecordsExceedDataLength(DbSchema.DbTable table, DbSchema.DbTableColumn column, int maxlen)
        {
            using (IDataReader r = DoReadQuery("SELECT TOP(1) 1 FROM {0} WHERE LEN({1}) > {2}", EscapeName(table.TableName), EscapeName(column.Name), maxlen))
            {
                // One row is enough, and TOP(1) keeps the server from returning more.
                return r.Read();
            }
        }

        public override bool TruncateColumnData(DbSchema.DbTable table, DbSchema.DbTableColumn column, string recordid, string columnvalue, int maxlen)
        {
            // SUBSTRING from position 1 keeps the first maxlen characters.
            string query = string.Format(
                "UPDATE {0} SET {1}=SUBSTRING({1}, 1, {2}) WHERE ",
                EscapeName(table.TableName), EscapeName(column.Name), maxlen
            );

            // With a record id the row is found by its ID column; otherwise every row whose value
            // equals columnvalue is truncated, which may be several.
            if (!string.IsNullOrEmpty(recordid))
            {
                query += string.Format("ID='{0}'", EscapeStringLiteral(recordid));
            }
            else
            {
                query += string.Format("{0}='{1}'", EscapeName(column.Name), EscapeStringLiteral(columnvalue));
            }

            // True when DoExecuteQuery reports at least one affected row.
            return DoExecuteQuery(table.TableName, query) > 0;
        }

        public override int RunSqlScript(string statements)
        {
            int cmdcount = 0;
            // Batches split on GO standing on its own line with CRLF on both sides, in any letter
            // case: A\r\nGO\r\nB yields A and B, while a script using bare LF stays one batch.
            string[] scriptbatch = Regex.Split(statements, "\r\nGO\r\n", RegexOptions.IgnoreCase);

            try
            {
                foreach (var cmd in scriptbatch)
                {
                    // Empty pieces from the split are skipped.
                    if (!string.IsNullOrEmpty(cmd))
                    {
                        // Each batch is reported through OnDbExecute; when doexec is false it is
                        // neither run nor counted.
                        OnDbExecute(string.Empty, cmd);
                        if (doexec)
                        {
                            // Requires conn to be a SqlConnection; the cast throws otherwise.
                            new System.Data.SqlClient.SqlCommand(cmd, (System.Data.SqlClient.SqlConnection)conn).ExecuteNonQuery();
                            ++cmdcount;

                            OnDbExecuteComplete(string.Empty, cmd);
                        }
                    }
                }
            }
            catch (System.Data.SqlClient.SqlException e)
            {
                // Any SqlException stops the remaining batches and is rethrown carrying only the
                // server message.
                throw new System.ApplicationException("Error running SQL script: " + e.Message);
            }

            // The number of batches actually executed.
            return cmdcount;
        }

        //// private helper functions

        private static string EscapeName(string name)
        {
            // escaping
            return "[" + name + "]";
        }

        private static string EscapeStringLiteral(string value)
        {
            // Doubling single quotes keeps a value inside a T-SQL string literal: O'Brien becomes
            // O''Brien; null passes through.
            return value == null ? null : value.Replace("'", "''");
        }
        
        private static DbSchema.DbTableColumnType GetDataTypeEnumFromStringAndSize(string typestr, int charlen)
        {
            try
            {
                switch (typestr)
                {
                    // These types have no enum counterpart and map to UNKNOWN.
                    case "smalldatetime":
                    case "text":
                    case "ntext":
                        return DbSchema.DbTableColumnType.UNKNOWN;
                    case "float":
                        return DbSchema.DbTableColumnType.DOUBLE;
                    case "varchar":
                        // -1 is SQL Server's max_length for varchar(max), read back as TEXT, which
                        // the reverse mapper turns into varchar(max) again.
                        if (charlen == -1)
                        {
                            return DbSchema.DbTableColumnType.TEXT;
                        }
                        else
                        {
                            return DbSchema.DbTableColumnType.VARCHAR;
                        }
                    case "nvarchar":
                        if (charlen == -1)
                        {
                            return DbSchema.DbTableColumnType.NTEXT;
                        }
                        else
                        {
                            return DbSchema.DbTableColumnType.NVARCHAR;
                        }
                    default:
                        // Any other name is matched to an enum member ignoring case; a name with
                        // no member throws and is rewrapped below with the type string.
                        return (DbSchema.DbTableColumnType)System.Enum.Parse(typeof(DbSchema.DbTableColumnType), typestr, true);
                }
            }
            catch
            {
                throw new System.ApplicationException(string.Format("Unable to convert database type string '{0}' to data type.", typestr));
            }
        }

        private static string GetDataTypeStringFromEnumAndSize(DbSchema.DbTableColumnType type, int charlen)
        {
            switch (type)
            {
                case DbSchema.DbTableColumnType.VARCHAR:
                    // SQL Server caps varchar(n) at 8000 and nvarchar(n) at 4000; longer values
                    // need TEXT or NTEXT, which map to the max types.
                    if (charlen <= 0 || charlen > 8000)
                    {
                        throw new System.ApplicationException("Invalid length value for varchar column '" + charlen + "'");
                    }

                    return string.Format("[varchar]({0})", charlen);
                case DbSchema.DbTableColumnType.NVARCHAR:
                    if (charlen <= 0 || charlen > 4000)
                    {
                        throw new System.ApplicationException("Invalid length value for nvarchar column '" + charlen + "'");
                    }

                    return string.Format("[nvarchar]({0})", charlen);
                case DbSchema.DbTableColumnType.TEXT:
                    return "[varchar](max)";
                case DbSchema.DbTableColumnType.NTEXT:
                    return "[nvarchar](max)";
                case DbSchema.DbTableColumnType.DOUBLE:
                    return "[float]";
                default:
                    // Other members use their lowercased name as the SQL type, so member names
                    // must match SQL Server type names; an undefined value gives a null name and
                    // throws.
                    string typestr = System.Enum.GetName(typeof(DbSchema.DbTableColumnType), type);
                    if (string.IsNullOrEmpty(typestr))
                    {
                        throw new System.ApplicationException("Unknown enum value '" + type + "'");
                    }
                    return "[" + typestr.ToLower() + "]";
            }
        }

        private static string GetDefaultValueFromString(string value)
        {
            // Default definitions come back wrapped: ('abc') becomes abc, ((0)) becomes 0 and
            // (NULL) becomes null.
            value = value.TrimStart('(').TrimEnd(')');
            value = value.TrimStart('\'').TrimEnd('\'');
            return (value == "NULL" ? null : value);
        }

        // will return string.Empty if there is no default (else should never happen)
        private string GetDefaultConstraintNameForColumn(DbSchema.DbTable table, DbSchema.DbTableColumn column)
        {
            // Stays string.Empty when the column has no default constraint.
            string result = string.Empty;

            // Joins constraints to the column by parent table and column id, keeping only rows
            // with a constraint name.
            string cmd = string.Format("SELECT sys.default_constraints.name FROM sys.tables LEFT JOIN sys.columns ON sys.tables.object_id=sys.columns.object_id LEFT JOIN sys.default_constraints ON sys.tables.object_id=sys.default_constraints.parent_object_id AND sys.columns.column_id=sys.default_constraints.parent_column_id WHERE sys.tables.name='{0}' AND sys.columns.name='{1}' AND sys.default_constraints.name IS NOT NULL", table.TableName, column.Name);
            var r = DoReadQuery(cmd);
            if (r.Read())
            {
                result = r.GetString(0);
            }
            r.Close();

            return result;
        }

        ////

        private static string MakeTableCreateStatement(DbSchema.DbTable table, bool skipNonclusteredIndices)
        {
            var stmts = new List<string>();

            // Every column gets a full definition; with skipNonclusteredIndices only the primary
            // key follows the CREATE TABLE.
            var rstmt = table.Columns.Select(MakeColumnFullDefinitionStatement);
            stmts.Add(string.Format("CREATE TABLE {0} ({1})", EscapeName(table.TableName), JoinForSQL(rstmt)));
            stmts.AddRange(table.Indexes.Where(i => !skipNonclusteredIndices || !IsNonClusteredIndex(i)).Select(i => MakeIndexCreateStatement(table, i)));

            // Statements joined by semicolon and newline run as one batch.
            return string.Join(";" + System.Environment.NewLine, stmts);
        }

        private static string MakeColumnFullDefinitionStatement(DbSchema.DbTableColumn column)
        {
            // Example: a nullable NVARCHAR(50) named Title with default x gives [Title]
            // [nvarchar](50) NULL DEFAULT ('x').
            string definestmt = EscapeName(column.Name) + " " + GetDataTypeStringFromEnumAndSize(column.ColumnType, column.CharLen);

            if (column.AutoIncrement)
            {
                definestmt += " IDENTITY(1,1) NOT FOR REPLICATION";
            }

            definestmt += (column.AllowNull ? " NULL" : " NOT NULL");

            // Identity columns get no DEFAULT clause because SQL Server does not allow one on
            // them; every other column gets one, DEFAULT (NULL) when none is set.
            if (!column.AutoIncrement)
            {
                definestmt += " DEFAULT (" + (null == column.DefaultValue ? "NULL" : "'" + column.DefaultValue + "'") + ")";
            }
            return definestmt;
        }

        private static string MakeColumnShortDefinitionStatement(DbSchema.DbTableColumn column)
        {
            // Used by ALTER COLUMN, which takes no DEFAULT clause; defaults are handled as
            // separate constraints.
            return EscapeName(column.Name) + " " + GetDataTypeStringFromEnumAndSize(column.ColumnType, column.CharLen) + (column.AllowNull ? " NULL" : " NOT NULL");
        }

        private static string MakeIndexCreateStatement(DbSchema.DbTable table, DbSchema.DbTableIndex index)
        {
            string stmt;
            // The primary key is added without CLUSTERED or NONCLUSTERED, so SQL Server's own
            // default applies; every other index is created NONCLUSTERED.
            if (index.IsPrimary)
            {
                stmt = string.Format("ALTER TABLE {0} ADD CONSTRAINT {1} PRIMARY KEY",
                        EscapeName(table.TableName), EscapeName(index.Name));
            }
            else
            {
                stmt = string.Format("CREATE {0} NONCLUSTERED INDEX {1} ON {2}",
                        (index.IsUnique ? "UNIQUE" : string.Empty), EscapeName(index.Name), EscapeName(table.TableName));
            }

            // Key columns go in parentheses and included ones in INCLUDE, e.g. CREATE UNIQUE
            // NONCLUSTERED INDEX [IX] ON [T] ([A]) INCLUDE ([B]).
            var icols = index.Columns.Where(ic => !ic.IsIncluded).Select(ic => EscapeName(ic.ColumnName));
            stmt += " (" + string.Join(",", icols) + ")";

            var ilcols = index.Columns.Where(ic => ic.IsIncluded).Select(ic => EscapeName(ic.ColumnName));
            if (ilcols.Count() > 0)
            {
                stmt += " INCLUDE (" + string.Join(",", ilcols) + ")";
            }

            return stmt;
        }

        private static bool IsNonClusteredIndex(DbSchema.DbTableIndex index)
        {
            // Every non-primary index counts as nonclustered, since the primary key is the only
            // index created without NONCLUSTERED.
            return !index.IsPrimary;
        }
    }
}
