/*
 * Builds or migrates a database from a DbSchema through an engine-specific worker and reports
 * progress and status through events. Populate drops and recreates every schema table, then runs
 * the engine's scripts and post actions, and stamps the schema version. Update reads the live
 * schema, rejects shortened columns that hold too-long data, creates or alters tables, drops
 * tables, columns and indexes missing from the target, and applies the version when something
 * changed. Both methods set the worker's DoExecuteStatements flag first; with false, non-query
 * statements sent through the worker's DoExecuteQuery are reported but not run.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;

namespace ValvoVex.DB
{
    public class DatabaseInitializer
    {
        /// <summary>
        /// Chosen once at construction; every schema read, DDL statement and script goes through
        /// it.
        /// </summary>
        protected IDatabaseInitializerWorker worker;

        /// <summary>
        /// The factory chooses the worker kind from the connection's runtime type.
        /// </summary>
        public DatabaseInitializer(IDbConnection dbconnection)
            : this(new DatabaseInitializerWorkerFactory(dbconnection))
        { }

        public DatabaseInitializer(IDatabaseInitializerWorkerFactory factory)
        {
            this.worker = factory.GetWorkerInstance();
            // The lambdas read this object's events only when the worker raises, so subscribers
            // added later still receive statements.
            this.worker.DbStatementEvent += (sender, args) =>
            {
                DatabaseInitializer.DbStatementEventHandler handlers = this.DbStatementEvent;
                if (handlers != null)
                {
                    handlers(sender, args);
                }
            };
            this.worker.DbStatementCompleteEvent += (sender, args) =>
            {
                DatabaseInitializer.DbStatementEventHandler handlers = this.DbStatementCompleteEvent;
                if (handlers != null)
                {
                    handlers(sender, args);
                }
            };
        }

        /// <summary>
        /// Only the worker's connection is replaced; the worker kind chosen at construction stays
        /// the same.
        /// </summary>
        public void SetDbConnection(IDbConnection dbconnection)
        {
            this.worker.SetDbConnection(dbconnection);
        }

        /// <summary>
        /// Each entry is copied into the worker's Options, overwriting equal keys and leaving the
        /// others in place; the worker reads them later through GetStringOption and GetIntOption.
        /// </summary>
        public virtual void SetWorkerOptions(Dictionary<string, Object> options)
        {
            foreach (string optionName in options.Keys)
            {
                this.worker.Options[optionName] = options[optionName];
            }
        }

        public virtual DbSchema GetSchemaDefinition()
        {
            // The schema returned is the one from the connection
            return this.worker.GetSchemaFromConnection();
        }

        /// <summary>
        /// Writes the live database's schema, not one loaded from a file.
        /// </summary>
        public virtual void WriteSchemaDefinitionFile(string schemafilepath)
        {
            DbSchema schema = GetSchemaDefinition();
            schema.SaveToXMLFile(schemafilepath);
        }

        public virtual void Populate(DbSchema schema, bool doexecute)
        {
            this.worker.DoExecuteStatements = doexecute;

            // Total steps = one per table + one per script for this engine + 3 (pre, post,
            // version). Example: 4 tables and 2 scripts give 9. This first event is raised before
            // any work is done.
            ProgressChangeEventArgs progress = new ProgressChangeEventArgs(schema.Tables.Count + CountSchemaScripts(schema) + 3); // pre + post + version
            OnProgressChange(progress);
            
            OnStatusChange("Running pre-populate actions...");
            this.worker.RunPrePopulateActions(schema);
            progress.IncrementProgress();
            OnProgressChange(progress);

            foreach (DbSchema.DbTable table in schema.Tables)
            {
                OnStatusChange("Creating table {0}...", table.TableName);
                // Each table is dropped if it exists and then created, so its existing rows are
                // lost; tables that are not in the schema are left alone.
                this.worker.DropTable(table.TableName, true);
                this.worker.CreateTable(table);
                progress.IncrementProgress();
                OnProgressChange(progress);
            }

            RunSchemaScripts(schema, progress);

            OnStatusChange("Running post-populate actions...");
            this.worker.RunPostPopulateActions(schema);
            progress.IncrementProgress();
            OnProgressChange(progress);

            OnStatusChange("Applying schema version...");
            this.worker.ApplySchemaVersion(schema);
            progress.IncrementProgress();
            OnProgressChange(progress);
        }

        public virtual void Populate(DbSchema schema)
        {
            Populate(schema, true);
        }

        public virtual void Populate(string schemafilepath, bool doexecute)
        {
            DbSchema schema = DbSchema.LoadFromXMLFile(schemafilepath);
            Populate(schema, doexecute);
        }

        public virtual void Populate(string schemafilepath)
        {
            Populate(schemafilepath, true);
        }

        /// <summary>
        /// The order matters: the data-length check runs before anything is changed, tables are
        /// created or altered before old objects are removed, and scripts run after the structure
        /// is in place.
        /// </summary>
        public virtual void Update(DbSchema schema, bool doexecute)
        {
            bool schemaUpdated = false;

            this.worker.DoExecuteStatements = doexecute;

            // The checker shares this worker, so its statements also reach this initializer's
            // DbStatement events.
            DatabaseChecker dchecker = new DatabaseChecker(this.worker);

            // Steps = tables + scripts + 5 (schema query and check, pre-update, old-object
            // removal, post-update, version). Example: 4 tables and 2 scripts give 11.
            ProgressChangeEventArgs progress = new ProgressChangeEventArgs(schema.Tables.Count + CountSchemaScripts(schema) + 5);
            OnProgressChange(progress);

            OnStatusChange("Querying current database schema...");
            DbSchema currentSchema = this.worker.GetSchemaFromConnection();
            
            // Throws ApplicationException before the pre-update actions or any DDL when a
            // shortened column holds longer data.
            dchecker.CheckDatabaseDataLengthsFast(schema, currentSchema);

            progress.IncrementProgress();
            OnProgressChange(progress);

            OnStatusChange("Running pre-update actions...");
            this.worker.RunPreUpdateActions(schema);
            progress.IncrementProgress();
            OnProgressChange(progress);

            foreach (DbSchema.DbTable table in schema.Tables)
            {
                OnStatusChange("Updating table {0}...", table.TableName);

                if (currentSchema.Tables.Contains(table.TableName))
                {
                    // The rows of an existing table marked AllowDrop are cleared before the table
                    // is altered.
                    if (table.AllowDrop)
                    {
                        this.worker.ClearTable(table.TableName);
                    }

                    DbSchema.DbTable currentTable = currentSchema.Tables.GetTableByName(table.TableName);

                    // UpdateTable is called first so that it still runs when schemaUpdated is
                    // already true; with the operands swapped, || would short-circuit and skip it.
                    schemaUpdated = this.worker.UpdateTable(currentTable, table) || schemaUpdated;
                }
                else
                {
                    this.worker.CreateTable(table);
                    schemaUpdated = true;
                }

                progress.IncrementProgress();
                OnProgressChange(progress);
            }

            OnStatusChange("Removing old database objects...");
            // Second pass over the live schema: tables missing from the target are dropped with
            // ifExists = false, and for kept tables every index and column missing by name is
            // collected and dropped in one worker call.
            foreach (DbSchema.DbTable currentTable in currentSchema.Tables)
            {
                if (schema.Tables.Contains(currentTable.TableName))
                {
                    // Check indexes and columns that dont exist in the latest schema, and drop those
                    List<DbSchema.DbTableElement> elementsToDrop = new List<DbSchema.DbTableElement>();
                    DbSchema.DbTable newTable = schema.Tables.GetTableByName(currentTable.TableName);

                    foreach (DbSchema.DbTableIndex currentIndex in currentTable.Indexes)
                    {
                        if (!newTable.Indexes.Contains(currentIndex.Name))
                        {
                            elementsToDrop.Add(currentIndex);
                            schemaUpdated = true;
                        }
                    }
                    foreach (DbSchema.DbTableColumn currentColumn in currentTable.Columns)
                    {
                        if (!newTable.Columns.Contains(currentColumn.Name))
                        {
                            elementsToDrop.Add(currentColumn);
                            schemaUpdated = true;
                        }
                    }
                    if (elementsToDrop.Count > 0)
                    {
                        this.worker.DropTableElements(currentTable, elementsToDrop);
                    }
                }
                else
                {
                    // Table is not in the latest schema, so drop it
                    this.worker.DropTable(currentTable.TableName, false);
                    schemaUpdated = true;
                }
            }

            progress.IncrementProgress();
            OnProgressChange(progress);

            RunSchemaScripts(schema, progress);

            OnStatusChange("Running post-update actions...");
            this.worker.RunPostUpdateActions(schema);
            progress.IncrementProgress();
            OnProgressChange(progress);

            OnStatusChange("Applying schema version if necessary...");
            // The version is applied when anything changed or when the target version is higher.
            // With current version 5: target 5 plus a new column throws, because the table changes
            // have already been issued by this point; target 6 is applied whether or not anything
            // changed.
            if (schemaUpdated || schema.Version > currentSchema.Version)
            {
                if (schema.Version <= currentSchema.Version)
                {
                    throw new System.ApplicationException("Schema version number must be updated when schema is updated");
                }
                this.worker.ApplySchemaVersion(schema);
            }
            progress.IncrementProgress();
            OnProgressChange(progress);
        }

        public virtual void Update(DbSchema schema)
        {
            Update(schema, true);
        }

        public virtual void Update(string schemafilepath, bool doexecute)
        {
            DbSchema schema = DbSchema.LoadFromXMLFile(schemafilepath);
            Update(schema, doexecute);
        }

        public virtual void Update(string schemafilepath)
        {
            Update(schemafilepath, true);
        }

        public event ProgressChangeEventHandler ProgressChangeEvent;
        /// <summary>
        /// Progress and status events are raised with a null sender.
        /// </summary>
        private void OnProgressChange(ProgressChangeEventArgs e)
        {
            ProgressChangeEventHandler handlers = this.ProgressChangeEvent;
            if (handlers != null)
            {
                handlers(null, e);
            }
        }

        public event StatusChangeEventHandler StatusChangeEvent;
        /// <summary>
        /// The message always goes through string.Format; table and script names are passed as
        /// arguments, not as part of the format.
        /// </summary>
        private void OnStatusChange(string StatusFormat, params object[] args)
        {
            StatusChangeEventHandler handlers = this.StatusChangeEvent;
            if (handlers != null)
            {
                handlers(null, new StatusChangeEventArgs(string.Format(StatusFormat, args)));
            }
        }

        public event DbStatementEventHandler DbStatementEvent;
        public event DbStatementEventHandler DbStatementCompleteEvent;

        /// <summary>
        /// Uses the same engine filter as RunSchemaScripts, so the progress total matches the steps
        /// actually taken.
        /// </summary>
        private int CountSchemaScripts(DbSchema schema)
        {
            return schema.Scripts.FindAll(s => s.ExistsForEngine(this.worker.DatabaseType)).Count;
        }

        /// <summary>
        /// Scripts run in list order, only those with content for the current engine, and each one
        /// advances the shared progress object by one step.
        /// </summary>
        private void RunSchemaScripts(DbSchema schema, ProgressChangeEventArgs e)
        {
            schema.Scripts.FindAll(s => s.ExistsForEngine(this.worker.DatabaseType)).ForEach(s =>
                {
                    OnStatusChange("Running SQL script {0}...", s.Name);
                    this.worker.RunSqlScript(s.GetScriptContent(this.worker.DatabaseType));
                    e.IncrementProgress();
                    OnProgressChange(e);
                });
        }

        public delegate void StatusChangeEventHandler(object sender, StatusChangeEventArgs e);
        public delegate void ProgressChangeEventHandler(object sender, ProgressChangeEventArgs e);
        public delegate void DbStatementEventHandler(object sender, DbStatementEventArgs e);
    }

}
