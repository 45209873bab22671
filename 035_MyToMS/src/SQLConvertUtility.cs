/*
 * Moves the data of a MySQL database into a SQL Server database and reports its progress through
 * events. A caller fills Config and calls PrepConns, which builds the MySQL connection string and
 * writes the SQL Server settings to the registry. The caller then calls DoConversion, which runs
 * these stages in order: an optional service stop, an optional drop and create, schema
 * initialization, an optional login and user creation, record counting, bulk copy, row-count and
 * row-data checks, the registry switch and audit, and an optional service start. Stage, status and
 * two progress counters (overall and current action) are kept in fields and pushed to subscribers
 * as each step finishes. The MySQL and SQL Server connections are fields shared by all methods,
 * and the SQL Server helpers replace the open connection rather than adding a second one.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.Reflection;
using Microsoft.Win32;
using System.Threading;
using System.Diagnostics;
using System.Web;
using System.Data;
using System.Data.SqlClient;
using System.Data.Common;

using MySql.Data;
using MySql.Data.MySqlClient;

using ValvoVex.DMZ.Core;
using ValvoVexDB = ValvoVex.DB;

namespace MyToMS
{
    public class SQLConvertUtility
    {
        public class StageChangeEventArgs : EventArgs
        {
            public readonly ConvertStage Stage;
            public StageChangeEventArgs(ConvertStage Stage)
            {
                this.Stage = Stage;
            }
        }

        public class ProgressChangeEventArgs : EventArgs
        {
            public readonly Int32 Max;
            /// <summary>
            /// Max is fixed but Progress is a mutable field. The increment helpers bump it in place
            /// and raise the same instance again, so a handler that keeps a reference sees later
            /// values too.
            /// </summary>
            public Int32 Progress;
            public ProgressChangeEventArgs(Int32 Max, Int32 Progress)
            {
                this.Max = Max;
                this.Progress = Progress;
            }
        }

        public class StatusChangeEventArgs : EventArgs
        {
            public readonly String Status = String.Empty;
            public StatusChangeEventArgs(String Status)
            {
                this.Status = Status;
            }
        }

        public delegate void StageChangeEventHandler(object sender, StageChangeEventArgs e);

        public delegate void ProgressChangeEventHandler(object sender, ProgressChangeEventArgs e);
        public delegate void StatusChangeEventHandler(object sender, StatusChangeEventArgs e);

        private const Int64 EncryptionKeyPlaceholder = 0;

        /// <summary>
        /// Created empty by the constructor and exposed through Config. Callers fill it before
        /// PrepConns, the existence checks or DoConversion, which read every server, database, user
        /// and auth setting from it.
        /// </summary>
        private SQLConvertConfig m_cfg;

        public SQLConvertConfig Config
        {
            get
            {
                return m_cfg;
            }
        }

        /// <summary>
        /// Shared MySQL connection. ConnectMySQL opens it, DoConversion reads through it, and
        /// Disconnect closes it.
        /// </summary>
        private MySqlConnection m_myconn = null;

        /// <summary>
        /// Shared SQL Server connection. ConnectSQLServer replaces it and DisconnectSQLServer
        /// clears it, so it points at master or the application database depending on the last
        /// connect call.
        /// </summary>
        private SqlConnection m_sqlconn = null;

        /// <summary>
        /// Default only. PrepConns rebuilds it from Config, so ConnectMySQL uses this value only
        /// when PrepConns has not run.
        /// </summary>
        private String m_myConnStr = String.Format("Server={0};Uid={1};Password={2};Database={3};Pooling=False",
            "127.0.0.1", "root", String.Empty, "moveittransfer");
        /// <summary>
        /// ConnectSQLServer rebuilds this string just before every open, so this initial value is
        /// never used to connect.
        /// </summary>
        private String m_sqlConnStr = String.Format("Server={0};Database={1};Integrated Security=True;Pooling=False", "127.0.0.1", "moveittransfer");

        private String m_status = String.Empty;
        /// <summary>
        /// Set only at the very end of a successful DoConversion. Every early return and every
        /// caught exception leaves it false, so callers check it rather than Status to learn
        /// whether the switch finished.
        /// </summary>
        private Boolean m_reallydone = false;

        private ConvertStage m_stage;

        private Int32 m_progress;

        /// <summary>
        /// When true, DoConversion neither stops nor starts the services, and the overall progress
        /// maximum drops by two.
        /// </summary>
        public Boolean SkipServices = false;
        /// <summary>
        /// When true, the per-row data comparison is skipped and its per-table steps leave the
        /// overall maximum. The row-count check still runs.
        /// </summary>
        public Boolean SkipVerifyData = false;

        public ConvertStage Stage
        {
            get
            {
                return m_stage;
            }
        }

        public Int32 Progress
        {
            get
            {
                return m_progress;
            }
        }

        public String Status
        {
            get
            {
                return m_status;
            }
        }

        public Boolean ReallyDone
        {
            get
            {
                return m_reallydone;
            }
        }

        public SQLConvertUtility()
        {
            m_cfg = new SQLConvertConfig();
        }

        /// <summary>
        /// Opens m_myConnStr, so PrepConns should run first. On a MySqlException the field is
        /// cleared and the error is rethrown as an ApplicationException carrying only the message.
        /// </summary>
        public void ConnectMySQL()
        {
            try
            {
                m_myconn = new MySqlConnection(m_myConnStr);
                m_myconn.Open();
            }
            catch (MySqlException x)
            {
                m_myconn = null;
                throw new ApplicationException("Error connecting to mysql: " + x.Message);
            }
        }

        /// <summary>
        /// Closes any open SQL Server connection first, so switching between master and the
        /// application database never leaves the old connection open. Uses integrated security
        /// when the admin login is set to Windows authentication, and SQL authentication with
        /// the admin credentials otherwise.
        /// </summary>
        public void ConnectSQLServer(SQLDBToConnectToType whichDb)
        {
            DisconnectSQLServer();

            try
            {
                // The string is rebuilt from Config on each call, so changes to the admin settings
                // take effect on the next connect. A failure leaves m_sqlconn null because the
                // disconnect above has already run.
                m_sqlConnStr = ComputeAdminConnStr(whichDb);
                m_sqlconn = new SqlConnection(m_sqlConnStr);
                m_sqlconn.Open();
            }
            catch (SqlException x)
            {
                m_sqlconn = null;
                throw new ApplicationException("Error connecting to SQL Server: " + x.Message);
            }
        }

        /// <summary>
        /// Does nothing when no connection is held, so it can be called repeatedly.
        /// </summary>
        public void DisconnectSQLServer()
        {
            if (m_sqlconn != null)
            {
                m_sqlconn.Close();
                m_sqlconn = null;
            }
        }

        /// <summary>
        /// Opens MySQL first and then SQL Server on master. Any exception, including the
        /// ApplicationException from either helper, becomes false, and its message is discarded.
        /// </summary>
        public Boolean Connect()
        {
            try
            {
                ConnectMySQL();
                ConnectSQLServer(SQLDBToConnectToType.MASTER_DB);
                return true;
            }
            catch
            {
            }

            return false;
        }

        /// <summary>
        /// Closes MySQL, then SQL Server, and swallows any error, so cleanup paths can call it
        /// without replacing an earlier exception.
        /// </summary>
        public void Disconnect()
        {
            try
            {
                if (m_myconn != null)
                {
                    m_myconn.Close();
                    m_myconn = null;
                }

                DisconnectSQLServer();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Needs an open SQL Server connection, such as the master connection opened by Connect.
        /// xp_loginconfig 'login mode' returns one row whose second column holds the mode, and only
        /// the exact text Mixed counts. Disconnect then closes both connections, so callers must
        /// connect again before further work.
        /// </summary>
        public Boolean CheckMixedAuthMode()
        {
            Boolean isMixed = false;

            SqlCommand sqlcom = m_sqlconn.CreateCommand();
            sqlcom.CommandText = "EXEC xp_loginconfig 'login mode';";
            using (IDataReader sqlreader = sqlcom.ExecuteReader())
            {
                sqlreader.Read();
                String loginmode = sqlreader[1].ToString();
                if ("Mixed" == loginmode)
                {
                    isMixed = true;
                }
            }

            Disconnect();
            return isMixed;
        }

        private Boolean SQLServerExistsCommon(SQLDBToConnectToType sqlConnectAs, String sql, String name)
        {
            Boolean exists = false;

            try
            {
                ConnectSQLServer(sqlConnectAs);

                SqlCommand sqlcmd = new SqlCommand(sql, m_sqlconn);
                sqlcmd.Parameters.AddWithValue("@name", (object)name ?? DBNull.Value);

                SqlDataReader sqlReader = sqlcmd.ExecuteReader();
                exists = sqlReader.Read();
                sqlReader.Close();
            }
            catch (Exception x)
            {
                LogUtility.Log(LogLev.ERROR, "Ignoring exception in SQLServerExistsCommon: " + x.Message);
                exists = false;
            }
            finally
            {
                Disconnect();
            }

            return exists;
        }

        public Boolean SQLServerDatabaseExists()
        {
            String sql = "select * from master.sys.databases where name=@name;";
            return SQLServerExistsCommon(SQLDBToConnectToType.MASTER_DB, sql, m_cfg.MSSQLDatabase);
        }

        public Boolean SQLLoginExists()
        {
            String sql = "SELECT * FROM sys.sql_logins WHERE name= @name;";
            return SQLServerExistsCommon(SQLDBToConnectToType.MASTER_DB, sql, m_cfg.MSSQLMOVEitUser);
        }

        /// <summary>
        /// sysusers lists the users of the current database, so this check connects to the
        /// application database rather than master. If that database cannot be opened, the connect
        /// fails and the result is false.
        /// </summary>
        public Boolean SQLUserExists()
        {
            String sql = "SELECT name FROM sysusers WHERE name = @name;";
            return SQLServerExistsCommon(SQLDBToConnectToType.APPLICATION_DB, sql, m_cfg.MSSQLMOVEitUser);
        }

        /// <summary>
        /// Runs the whole conversion on the calling thread. Most failures are reported through
        /// Status rather than thrown: connection failures, version mismatches and verification
        /// failures set Status and return, and other exceptions are caught below. Stages must keep
        /// this order because later ones reuse schema, tableCounts and the connections set up
        /// earlier.
        /// </summary>
        public void DoConversion()
        {
            OnStageChange(ConvertStage.Start);
            // Set only once the services are actually stopped, so the finally restarts them only
            // then. It is cleared just before the normal start so the services are not started
            // twice.
            bool servicesStopped = false;

            try
            {
                try
                {
                    // Connect swallows its own errors, so this catch guards anything else thrown
                    // here. Either way nothing has been changed yet, and the method leaves without
                    // touching the services.
                    if (!Connect())
                    {
                        OnStatusChange("Failed to connect to one of the databases, unable to continue.");
                        return;
                    }
                }
                catch (Exception x)
                {
                    LogUtility.Log(LogLev.ERROR, "ERROR: " + x.Message);
                    OnStatusChange("Failed to connect to one of the databases, unable to continue.");
                    return;
                }

                // The initializer is built on the master connection and later handed the
                // application-database connection through SetDbConnection. Its two events only
                // feed the debug log.
                ValvoVexDB.DatabaseInitializer dbInit = new ValvoVexDB.DatabaseInitializer(m_sqlconn);
                dbInit.StatusChangeEvent += (object sender, ValvoVexDB.StatusChangeEventArgs e) =>
                {
                    LogUtility.Log(LogLev.DEBUG, "ValvoVex.DB.Init Status: " + e.Status);
                };

                dbInit.DbStatementEvent += (object sender, ValvoVexDB.DbStatementEventArgs e) =>
                {
                    LogUtility.Log(LogLev.DEBUG, "ValvoVex.DB.Init Statement: " + e.Statement);
                };

                m_status = String.Empty;

                OnStatusChange("Loading database schema");
                string schemaFile = Path.Combine(m_cfg.DataPath, "DatabaseSchema.xml");
                ValvoVexDB.DbSchema schema = ValvoVexDB.DbSchema.LoadFromXMLFile(schemaFile);

                // compare schema versions now since we're going to overwrite the schema soon
                LogUtility.Log(LogLev.DEBUG, "Checking schema version");
                // Stays 0 if the MySQL schema table has no rows, which then fails the comparison
                // below unless the XML version is also 0.
                int dbSchemaVersion = 0;

                MySqlDataReader rdr = new MySqlCommand("SELECT " + ValvoVex.DB.DbSchema.DbSchemaTable.VersionColumnName + " FROM "
                    + ValvoVex.DB.DbSchema.DbSchemaTable.SchemaTableName, m_myconn).ExecuteReader();

                // Only the first row is read, and the break ends the loop after it.
                while (rdr.Read())
                {
                    dbSchemaVersion = rdr.GetInt32(ValvoVexDB.DbSchema.DbSchemaTable.VersionColumnName);

                    break;
                }

                // The reader must be closed before the next command on m_myconn, since MySql.Data
                // allows only one open reader per connection.
                rdr.Close();

                // Checked before the services are stopped or the target database is touched, so a
                // mismatch changes nothing. Example: DB version 5 with XML version 6 reports both
                // numbers and returns.
                if (dbSchemaVersion != schema.Version)
                {
                    OnStatusChange(String.Format("ERROR: Schema versions don't match, Version in DB: {0}, Version in XML: {1}", dbSchemaVersion, schema.Version));
                    return;
                }

                // Overall progress maximum. With services handled, non-Mixed auth, data
                // verification on and 10 schema tables it is 1+1+1+0+1+10+10+10+1+1 = 36. Skipping
                // services removes 2 and skipping verification removes 10.
                int maxStages = (SkipServices ? 0 : 1) /*1 stop svc*/
                    + 1
                    + 1
                    + (m_cfg.MSSQLMOVEitAuth == SQLAuthMode.Mixed ? 1 : 0)
                    + 1
                    + schema.Tables.Count
                    + schema.Tables.Count
                    + (SkipVerifyData ? 0 : schema.Tables.Count)
                    + 1 /*1 step to gather table counts*/
                    + (SkipServices ? 0 : 1); /*1 start svc*/
                // Must be set before the first IncrementConversionProgress, which dereferences it.
                m_conversionprogress = new ProgressChangeEventArgs(maxStages, 0);

                if (!SkipServices)
                {
                    // Each step gets a fresh action counter whose Max is that step's unit count,
                    // so subscribers can show a per-step bar next to the overall one.
                    m_actionprogress = new ProgressChangeEventArgs(1, 0);
                    OnStageChange(ConvertStage.StopSvcs);
                    OnStatusChange("Stopping ValvoVex Transfer services");
                    DMZManagementUtility.StopDMZ(false);
                    // Set after StopDMZ returns, so if stopping throws, the finally does not try
                    // to start the services.
                    servicesStopped = true;
                    IncrementActionProgress();
                    IncrementConversionProgress();
                }
                else
                {
                    LogUtility.Log(LogLev.INFO, "Skipped ValvoVex Transfer service stop");
                }

                OnStageChange(ConvertStage.Create);

                if (m_cfg.ShouldDropAndRecreateTargetDB)
                {
                    m_actionprogress = new ProgressChangeEventArgs(1, 0);
                    OnStatusChange("Dropping Existing Database (if any)");
                    // The script's database-name token is replaced with the configured name. Both
                    // the drop and create scripts run on the master connection opened by Connect,
                    // with a 120-second timeout.
                    new SqlCommand(TechBase.ReadEntireFile(Path.Combine(m_cfg.DataPath, "SQLDropDatabaseIf.sql")).Replace("moveitdmz", m_cfg.MSSQLDatabase), m_sqlconn) { CommandTimeout = 120 }.ExecuteNonQuery();
                    IncrementActionProgress();
                    IncrementConversionProgress();

                    m_actionprogress = new ProgressChangeEventArgs(1, 0);
                    OnStatusChange("Creating Database");
                    string createDb = TechBase.ReadEntireFile(Path.Combine(m_cfg.DataPath, "SQLCreateDatabase.sql"));
                    LogUtility.Log(LogLev.INFO, "SQLCreateDatabase.sql Read");
                    createDb = createDb.Replace("moveitdmz", m_cfg.MSSQLDatabase);
                    LogUtility.Log(LogLev.DEBUG, "SQLCreateDatabase.sql Statements: {0}", Environment.NewLine + createDb);
                    new SqlCommand(createDb, m_sqlconn) { CommandTimeout = 120 }.ExecuteNonQuery();
                    IncrementActionProgress();
                    IncrementConversionProgress();
                    LogUtility.Log(LogLev.INFO, "SQLCreateDatabase.sql Executed");
                }

                m_actionprogress = new ProgressChangeEventArgs(2, 0);
                OnStatusChange("Initializing Database");
                // Switching to the application database closes the master connection. The
                // initializer must get the new connection before Populate, or it would still hold
                // the closed one.
                ConnectSQLServer(SQLDBToConnectToType.APPLICATION_DB);
                dbInit.SetDbConnection(m_sqlconn);
                dbInit.Populate(schema);
                IncrementActionProgress();
                IncrementConversionProgress();
                LogUtility.Log(LogLev.INFO, "Database initialized");

                // Logins are server-level and are created from master. The database user is then
                // created inside the application database, so the connection is switched between
                // the two scripts.
                if (m_cfg.MSSQLMOVEitAuth == SQLAuthMode.Mixed)
                {
                    m_actionprogress = new ProgressChangeEventArgs(1, 0);
                    OnStatusChange("Creating New Database Login");
                    ConnectSQLServer(SQLDBToConnectToType.MASTER_DB);
                    // The Default dialect uses the SQL Server login script, and any other dialect
                    // uses the Azure SQL one.
                    string dbTypeFile = ((m_cfg.DBDialect == DBDialectType.Default)
                        ? "SQLCreateLoginSQLServer.sql"
                        : "SQLCreateLoginAzureSQL.sql");
                    string createLoginU = TechBase.ReadEntireFile(Path.Combine(m_cfg.DataPath, dbTypeFile));
                    LogUtility.Log(LogLev.INFO, dbTypeFile + " read");

                    DbProviderFactory mssqlProvider = SqlClientFactory.Instance;

                    // Script tokens are replaced with the user name and password as returned by
                    // DatabaseExtension.EscapeValue for the SQL Server provider. In the debug log
                    // copy, the escaped password is swapped for the text from
                    // SafelyDescribePassword.
                    createLoginU = createLoginU.Replace("moveituser", DatabaseExtension.EscapeValue(mssqlProvider, m_cfg.MSSQLMOVEitUser));
                    createLoginU = createLoginU.Replace("moveitpassword", DatabaseExtension.EscapeValue(mssqlProvider, m_cfg.MSSQLMOVEitPassword));
                    LogUtility.Log(LogLev.DEBUG, dbTypeFile + " statements: {0}", Environment.NewLine + createLoginU.Replace(
                        DatabaseExtension.EscapeValue(mssqlProvider, m_cfg.MSSQLMOVEitPassword), TechBase.SafelyDescribePassword(m_cfg.MSSQLMOVEitPassword)));

                    new SqlCommand(createLoginU, m_sqlconn).ExecuteNonQuery();
                    IncrementActionProgress();
                    IncrementConversionProgress();
                    LogUtility.Log(LogLev.INFO, dbTypeFile + " executed");

                    OnStatusChange("Creating Database User");
                    ConnectSQLServer(SQLDBToConnectToType.APPLICATION_DB);
                    string createUser = TechBase.ReadEntireFile(Path.Combine(m_cfg.DataPath, "SQLCreateUser.sql"));
                    LogUtility.Log(LogLev.INFO, "SQLCreateUser.sql Read");

                    DbProviderFactory mssqlProvider2 = SqlClientFactory.Instance;

                    // The bracketed database token is replaced with the bracketed configured name
                    // first. The user and password tokens then get the same escaping and log
                    // masking as in the login script.
                    createUser = createUser.Replace("[moveitdmz]", "[" + m_cfg.MSSQLDatabase + "]");
                    createUser = createUser.Replace("moveituser", DatabaseExtension.EscapeValue(mssqlProvider2, m_cfg.MSSQLMOVEitUser));
                    createUser = createUser.Replace("moveitpassword", DatabaseExtension.EscapeValue(mssqlProvider2, m_cfg.MSSQLMOVEitPassword));
                    LogUtility.Log(LogLev.DEBUG, "SQLCreateUser.sql Statements: {0}", Environment.NewLine + createUser.Replace(
                        DatabaseExtension.EscapeValue(mssqlProvider2, m_cfg.MSSQLMOVEitPassword), TechBase.SafelyDescribePassword(m_cfg.MSSQLMOVEitPassword)));

                    new SqlCommand(createUser, m_sqlconn).ExecuteNonQuery();
                    IncrementActionProgress();
                    IncrementConversionProgress();
                    LogUtility.Log(LogLev.INFO, "SQLCreateUser.sql Executed");
                }

                OnStageChange(ConvertStage.Copy);

                m_actionprogress = new ProgressChangeEventArgs(schema.Tables.Count, 0);
                OnStatusChange("Counting records in MySQL database");

                // tableCounts holds only tables that are not skipped, so every later lookup sits
                // inside the same SkipTables check. A duplicate table name in the schema would
                // make Add throw.
                Int32 recCount = 0;
                Dictionary<String, Int32> tableCounts = new Dictionary<String, Int32>();

                DbProviderFactory mysqlProvider = MySqlClientFactory.Instance;

                foreach (ValvoVexDB.DbSchema.DbTable table in schema.Tables)
                {
                    if (m_cfg.SkipTables.Contains(table.TableName))
                    {
                        LogUtility.Log(LogLev.INFO, "Skipping record count for table {0}", table.TableName);
                    }
                    else
                    {
                        MySqlCommand mycmd = m_myconn.CreateCommand();

                        mycmd.CommandText = "SELECT COUNT(*) FROM " + DatabaseExtension.EscapeName(mysqlProvider, table.TableName);
                        // COUNT(*) returns exactly one row, so one Read is enough.
                        using (IDataReader myreader = mycmd.ExecuteReader(CommandBehavior.SequentialAccess))
                        {
                            myreader.Read();
                            tableCounts.Add(table.TableName, myreader.GetInt32(0));
                            recCount += tableCounts[table.TableName];
                            LogUtility.Log(LogLev.INFO, "Found {0} records in table {1}", myreader.GetString(0), table.TableName);
                        }
                    }
                    // Action progress also advances for skipped tables, matching the Max of
                    // schema.Tables.Count set above.
                    IncrementActionProgress();
                }
                // Counting is one overall step, however many tables there are.
                IncrementConversionProgress();

                LogUtility.Log(LogLev.INFO, "Total records in source db: " + recCount);

                foreach (ValvoVexDB.DbSchema.DbTable table in schema.Tables)
                {
                    if (m_cfg.SkipTables.Contains(table.TableName))
                    {
                        LogUtility.Log(LogLev.INFO, "Skipping data copy for table {0}", table.TableName);
                    }
                    else
                    {
                        m_actionprogress = new ProgressChangeEventArgs(tableCounts[table.TableName], 0);
                        OnStatusChange(String.Format("Copying data from table {0} ({1} records)", table.TableName, tableCounts[table.TableName]));

                        // Existing target rows are deleted first so a rerun does not duplicate
                        // data. The delete runs outside the bulk-copy transaction and is not
                        // undone if the copy later fails.
                        SqlCommand clrcmd = m_sqlconn.CreateCommand();
                        clrcmd.CommandText = "DELETE FROM " + table.TableName;
                        clrcmd.ExecuteNonQuery();

                        List<ValvoVexDB.DbSchema.DbTableColumn> columns = new List<ValvoVexDB.DbSchema.DbTableColumn>(table.Columns);
                        List<String> colnames = columns.ConvertAll<String>(delegate(ValvoVexDB.DbSchema.DbTableColumn col) { return col.Name; });
                        MySqlCommand mycmd = m_myconn.CreateCommand();
                        // Columns are selected in schema order, and the bulk copy has no column
                        // mappings, so SqlBulkCopy matches them to the target table by position.
                        // The schema order must therefore agree with the SQL Server table's column
                        // order.
                        mycmd.CommandText = "SELECT " + String.Join(",", colnames.ToArray()) + " FROM " + DatabaseExtension.EscapeName(mysqlProvider, table.TableName);

                        using (IDataReader myreader = mycmd.ExecuteReader(CommandBehavior.SequentialAccess))
                        {
                            // we can't create a bulk copy until we already have a myreader, because it needs to determine column names and types, like a faux GetSchema
                            SqlTransaction trans = m_sqlconn.BeginTransaction();
                            // KeepIdentity keeps source identity values, TableLock takes a
                            // bulk-update lock, and KeepNulls writes nulls instead of column
                            // defaults. The commit happens only after WriteToServer returns; if
                            // WriteToServer throws, the commit is skipped and the exception
                            // reaches the outer catch.
                            using (SqlBulkCopy bc = new SqlBulkCopy(m_sqlconn, /* options */ SqlBulkCopyOptions.KeepIdentity | SqlBulkCopyOptions.TableLock | SqlBulkCopyOptions.KeepNulls, trans))
                            {
                                bc.DestinationTableName = table.TableName;
                                bc.NotifyAfter = 1; // 1 is min
                                // With NotifyAfter at 1, each copied row raises bc_SqlRowsCopied,
                                // so action progress counts rows up to this table's MySQL record
                                // count.
                                bc.SqlRowsCopied += new SqlRowsCopiedEventHandler(bc_SqlRowsCopied);
                                // Six hours, or 21600 seconds, for a single table's copy.
                                bc.BulkCopyTimeout = 6 * 60 * 60;
                                bc.WriteToServer(myreader);
                                trans.Commit();
                            }
                        }
                    }

                    // One overall step per schema table, whether it was skipped or copied.
                    IncrementConversionProgress();
                }

                LogUtility.Log(LogLev.INFO, "Done with Copy");

                OnStageChange(ConvertStage.Verify);

                foreach (ValvoVexDB.DbSchema.DbTable table in schema.Tables)
                {
                    if (m_cfg.SkipTables.Contains(table.TableName))
                    {
                        LogUtility.Log(LogLev.INFO, "Skipping row count verification for table {0}", table.TableName);
                    }
                    else
                    {
                        m_actionprogress = new ProgressChangeEventArgs(1, 0);
                        OnStatusChange("Verifying row count in table " + table.TableName);

                        // The row count now comes from SQL Server and is compared with the MySQL
                        // count taken before the copy. Example: 1000 rows counted in MySQL but 998
                        // in SQL Server stops the conversion here.
                        SqlCommand clrcmd = m_sqlconn.CreateCommand();
                        clrcmd.CommandText = "SELECT COUNT(*) FROM " + table.TableName;
                        clrcmd.ExecuteNonQuery();

                        using (IDataReader myreader = clrcmd.ExecuteReader(CommandBehavior.SequentialAccess))
                        {
                            if (myreader.Read())
                            {
                                if (myreader.GetInt32(0) != tableCounts[table.TableName])
                                {
                                    OnStatusChange("ERROR: Row counts do not match in table " + table.TableName);
                                    // Returning here skips the registry switch, and ReallyDone
                                    // stays false; the finally below starts the services again.
                                    return;
                                }
                            }
                            else
                            {
                                OnStatusChange("ERROR: Row count compare failed in table " + table.TableName + "; perhaps a table is missing or corrupt");
                                return;
                            }
                        }

                        IncrementActionProgress();
                    }

                    IncrementConversionProgress();
                }

                if (!SkipVerifyData)
                {
                    // Counts mismatches across all tables. The method stops only after every table
                    // is checked, so each mismatch shows in Status first.
                    Int32 errorCount = 0;

                    foreach (ValvoVexDB.DbSchema.DbTable table in schema.Tables)
                    {
                        if (m_cfg.SkipTables.Contains(table.TableName))
                        {
                            LogUtility.Log(LogLev.INFO, "Skipping row data verification for table {0}", table.TableName);
                        }
                        else
                        {
                            m_actionprogress = new ProgressChangeEventArgs(tableCounts[table.TableName], 0);
                            OnStatusChange(String.Format("Verifying data in table {0} ({1} records)", table.TableName, tableCounts[table.TableName]));

                            SqlCommand clrcmd = m_sqlconn.CreateCommand();
                            // Each SQL Server row is looked up in MySQL by all of its column
                            // values. The one-hour timeout covers reading the whole table.
                            clrcmd.CommandText = "SELECT * FROM " + table.TableName;
                            clrcmd.CommandTimeout = 3600;

                            using (IDataReader myreader = clrcmd.ExecuteReader(CommandBehavior.SequentialAccess))
                            {
                                while (myreader.Read())
                                {
                                    // The key name is used only in the error message. It defaults
                                    // to ID, and the two tables named below use another column.
                                    String pkFieldName = "ID";
                                    String pkFieldValue = String.Empty;

                                    // some pk schema tags are wrong, just handle the ones we care about here
                                    if (table.TableName == "nodestatus")
                                    {
                                        pkFieldName = "NodeID";
                                    }

                                    if (table.TableName == "users")
                                    {
                                        pkFieldName = "Username";
                                    }

                                    StringBuilder where = new StringBuilder();
                                    StringBuilder readablewhere = new StringBuilder();

                                    IDbCommand oraThingy = m_myconn.CreateCommand();
                                    // One MySQL COUNT query is built per row from every column of
                                    // that row: a null becomes IS NULL, and any other value
                                    // becomes an equality against a ?-prefixed MySqlParameter.
                                    // Example: ID=5, Name='a' and a null Note give WHERE `ID`= ?ID
                                    // AND `Name`= ?Name AND `Note` IS NULL.
                                    oraThingy.CommandText = "SELECT COUNT(*) FROM " + DatabaseExtension.EscapeName(mysqlProvider, table.TableName) + " WHERE ";
                                    for (int i = 0; i < myreader.FieldCount; ++i)
                                    {
                                        String fieldName = myreader.GetName(i);
                                        Object fieldVal = myreader.IsDBNull(i) ? null : myreader.GetValue(i);

                                        if (fieldName == pkFieldName)
                                        {
                                            pkFieldValue = fieldVal.ToString();
                                        }

                                        if (fieldVal == null)
                                        {
                                            where.Append(fieldName + "=NULL,");
                                            readablewhere.Append("`" + fieldName + "` IS NULL AND ");
                                        }
                                        else
                                        {
                                            where.Append(fieldName + "=" + fieldVal.ToString() + ",");
                                            readablewhere.Append("`" + fieldName + "`= ?" + fieldName + " AND ");

                                            oraThingy.Parameters.Add(new MySqlParameter("?" + fieldName, fieldVal));
                                        }
                                    }
                                    // Removes the four characters "AND " left after the last
                                    // column.
                                    readablewhere.Length -= 4;

                                    oraThingy.CommandText += readablewhere.ToString();
                                    using (IDataReader oraThingyReader = oraThingy.ExecuteReader(CommandBehavior.SequentialAccess))
                                    {
                                        if (oraThingyReader.Read())
                                        {
                                            Int32 rowCount = oraThingyReader.GetInt32(0);
                                            // Exactly one match is required. 0 means no MySQL row
                                            // has all these values, and more than 1 means several
                                            // rows do.
                                            if (rowCount != 1)
                                            {
                                                errorCount++;
                                                OnStatusChange(String.Format("ERROR: Row data does not match in table {0} with {1}={2}; expected 1 matching row, found {3}",
                                                    table.TableName, pkFieldName, pkFieldValue, rowCount.ToString()));
                                            }
                                        }
                                    }

                                    // Action progress counts SQL Server rows against a Max taken
                                    // from the MySQL count.
                                    IncrementActionProgress();
                                }
                            }
                        }

                        IncrementConversionProgress();
                    }

                    if (errorCount > 0)
                    {
                        OnStatusChange(String.Format("ERROR: Verify data encountered {0} error(s)", errorCount.ToString()));

                        return;
                    }
                }
                else
                {
                    LogUtility.Log(LogLev.INFO, "Skipped row data verification");
                }

                LogUtility.Log(LogLev.INFO, "Done with verify");

                OnStageChange(ConvertStage.Registry);
                // A Max of three covers the missing-driver step, the install and the audit. When
                // the driver is already present, only the audit increments.
                m_actionprogress = new ProgressChangeEventArgs(3, 0);

                OnStatusChange("Checking for Microsoft OLE DB Driver for SQL Server");
                // The OLE DB driver is looked for by its DLL in the system directory. When it is
                // missing, the installer matching the OS bitness runs from the executing
                // assembly's folder, passively and with license acceptance, and this thread waits
                // for it to exit.
                string needDepName = Path.Combine(Environment.SystemDirectory, "msoledbsql.dll");
                if (!File.Exists(needDepName))
                {
                    IncrementActionProgress();
                    OnStatusChange("Installing Microsoft OLE DB Driver for SQL Server");
                    FileInfo installer = new FileInfo(Path.Combine(Path.GetDirectoryName(
                        Assembly.GetExecutingAssembly().Location),
                        VersionUtility.Is64BitWindows() ? "msoledbsql_x64.msi" : "msoledbsql.msi"));
                    if (installer.Exists)
                    {
                        Process p = new Process();
                        p.StartInfo.FileName = installer.FullName;
                        p.StartInfo.Arguments = "/passive IACCEPTMSOLEDBSQLLICENSETERMS=YES";
                        p.Start();
                        p.WaitForExit();

                        IncrementActionProgress();
                        LogUtility.Log(LogLev.INFO, "Microsoft OLE DB Driver for SQL Server install ({0}) complete", installer.Name);
                    }
                    else
                    {
                        OnStatusChange("ERROR: Unable to locate Microsoft OLE DB Driver for SQL Server installation package: " + installer.FullName);
                        // A missing installer stops the conversion before the registry is
                        // switched, and the finally restarts any stopped services.
                        return;
                    }
                }

                // A registry write failure is reported but does not stop the audit or the service
                // start that follow.
                try
                {
                    OnStatusChange("Setting Database Engine");
                    RegUtility.SetSILRegValue("DBEngine", "SQLServer");
                }
                catch (Exception x)
                {
                    OnStatusChange("Error writing to registry: " + x.Message);
                }

                OnStatusChange("Recording registry changes to audit table");

                // The admin connection is closed before DbConn opens its own connection from
                // SystemSettings for SQLServer. The audit records the engine value and the SQL
                // Server values that PrepConns wrote.
                DisconnectSQLServer();

                using (DbConn valvovex = new DbConn(SystemSettings.DatabaseSettings(null, "SQLServer")))
                {
                    if (valvovex.Connect())
                    {
                        RegUtility.AuditExistingSILReg(String.Empty, "DBEngine");
                        RegUtility.AuditExistingSILReg("SQLServer", "Server");
                        RegUtility.AuditExistingSILReg("SQLServer", "Database");
                        RegUtility.AuditExistingSILReg("SQLServer", "User");
                        RegUtility.AuditExistingSILReg("SQLServer", "Password");
                        RegUtility.AuditExistingSILReg("SQLServer", "OptionA");
                        RegUtility.AuditExistingSILReg("SQLServer", "OptionN");
                        RegUtility.AuditExistingSILReg("SQLServer", "Dialect");
                    }
                    else
                    {
                        // Thrown to the outer catch, which reports it. The finally below
                        // starts the services again.
                        throw new Exception("Unable to connect to SQL Server database to record registry changes");
                    }
                }

                IncrementActionProgress();
                IncrementConversionProgress();

                if (!SkipServices)
                {
                    m_actionprogress = new ProgressChangeEventArgs(1, 0);
                    OnStageChange(ConvertStage.StartSvcs);
                    OnStatusChange("Starting ValvoVex Transfer services");
                    // Cleared before StartDMZ, so a failed start is not followed by a second start
                    // in the finally.
                    servicesStopped = false;
                    DMZManagementUtility.StartDMZ(false);
                    IncrementActionProgress();
                    IncrementConversionProgress();
                }
                else
                {
                    LogUtility.Log(LogLev.INFO, "Skipped ValvoVex Transfer service start");
                }

                OnStageChange(ConvertStage.Complete);

                OnStatusChange("Conversion complete");
                m_reallydone = true;
            }
            catch (Exception x)
            {
                OnStatusChange("Error during conversion: " + x.Message);
                LogUtility.Log(LogLev.ERROR, x.StackTrace);
            }
            finally
            {
                // Services stopped above are started again when the conversion stops early or
                // fails, so the server is not left down; the status keeps the error.
                if (servicesStopped)
                    DMZManagementUtility.StartDMZ(false);
            }

            // Reached after normal completion or after the catch has reported an error. The early
            // returns inside the try leave the method before this line.
            Disconnect();
        }

        /// <summary>
        /// Builds a SQL-authentication admin string for master or the configured application
        /// database, using the admin user and password from Config.
        /// </summary>
        public String ComputeSQLAuthConnStr(SQLDBToConnectToType whichDb)
        {
            String dbname = whichDb == SQLDBToConnectToType.MASTER_DB ? "master" : m_cfg.MSSQLDatabase;
            return DatabaseExtension.CreateConnectionString(
                SIDBEngine.SQLServer,
                "Server={0};Database={1};Uid={2};Pwd={3};Pooling=False",
                m_cfg.MSSQLServer,
                dbname,
                m_cfg.MSSQLAdminUser,
                m_cfg.MSSQLAdminPassword);
        }

        /// <summary>
        /// Admin connection to master or the configured application database: integrated security
        /// when the admin login uses Windows authentication, SQL authentication otherwise.
        /// </summary>
        private String ComputeAdminConnStr(SQLDBToConnectToType whichDb)
        {
            if (m_cfg.MSSQLAdminAuth == SQLAuthMode.Windows)
            {
                return DatabaseExtension.CreateConnectionString(
                    SIDBEngine.SQLServer,
                    "Server={0};Database={1};Integrated Security=True;Pooling=False",
                    m_cfg.MSSQLServer,
                    whichDb == SQLDBToConnectToType.MASTER_DB ? "master" : m_cfg.MSSQLDatabase,
                    String.Empty,
                    String.Empty);
            }
            return this.ComputeSQLAuthConnStr(whichDb);
        }

        /// <summary>
        /// set but don't connect conn strings for MyConn and SQLConn
        /// </summary>
        public void PrepConns()
        {
            // Must run before Connect or DoConversion, because ConnectMySQL opens m_myConnStr and
            // only this method fills it from Config.
            m_myConnStr = DatabaseExtension.CreateConnectionString(
                SIDBEngine.MySQL,
                "Server={0};Database={1};Uid={2};Password={3};Pooling=False",
                m_cfg.MySQLServer,
                m_cfg.MySQLDatabase,
                m_cfg.MySQLUser,
                m_cfg.MySQLPassword);

            m_sqlConnStr = ComputeAdminConnStr(SQLDBToConnectToType.MASTER_DB);

            // When a mirror is set, the mirror partner is appended to both stored strings.
            // Example: an MSSQLMirror of srv2 adds Failover Partner=srv2; to each.
            String mirrorClause = m_cfg.MSSQLMirror.Length > 0 ? "Failover Partner=" + m_cfg.MSSQLMirror + ";" : String.Empty;

            String siladminA = String.Empty;
            String siladminN = String.Empty;
            String silpass = String.Empty;

            // OptionA is the pooled form and OptionN the non-pooled one, and both keep their {n}
            // format placeholders in the stored text. Mixed mode also stores the application
            // password encrypted, or empty when none is set. Integrated and any other mode store
            // an empty password.
            switch (m_cfg.MSSQLMOVEitAuth)
            {
                case SQLAuthMode.Mixed:
                    siladminA = "Server={0};Database={1};Uid={2};Pwd={3};Pooling=True;Connect Timeout=10;" + mirrorClause;
                    siladminN = "Server={0};Database={1};Uid={2};Pwd={3};Pooling=False;Connect Timeout=10;" + mirrorClause;
                    silpass = m_cfg.MSSQLMOVEitPassword.Length > 0 ? EncryptUtility.Encrypt(m_cfg.MSSQLMOVEitPassword, CGKI.GKIS(EncryptionKeyPlaceholder, EncryptionKeyPlaceholder, EncryptionKeyPlaceholder, EncryptionKeyPlaceholder, EncryptionKeyPlaceholder)) : String.Empty;

                    break;

                default:
                case SQLAuthMode.Integrated:
                    siladminA = "Server={0};Database={1};Integrated Security=True;Pooling=True;Connect Timeout=10;" + mirrorClause;
                    siladminN = "Server={0};Database={1};Integrated Security=True;Pooling=False;Connect Timeout=10;" + mirrorClause;
                    break;
            }

            // Writes the settings to the registry now, before any connection is tried.
            // DoConversion later records these same values in the audit table after switching the
            // engine.
            RegUtility.SetSILRegValue("SQLServer", "Server", m_cfg.MSSQLServer, RegistryValueKind.String);
            RegUtility.SetSILRegValue("SQLServer", "Database", m_cfg.MSSQLDatabase, RegistryValueKind.String);
            RegUtility.SetSILRegValue("SQLServer", "User", m_cfg.MSSQLMOVEitUser, RegistryValueKind.String);
            RegUtility.SetSILRegValue("SQLServer", "Password", silpass, RegistryValueKind.String);
            RegUtility.SetSILRegValue("SQLServer", "OptionA", siladminA, RegistryValueKind.String);
            RegUtility.SetSILRegValue("SQLServer", "OptionN", siladminN, RegistryValueKind.String);
            RegUtility.SetSILRegValue("SQLServer", "Dialect", m_cfg.DBDialect.ToString(), RegistryValueKind.String);
        }

        /// <summary>
        /// Fires once per row because NotifyAfter is 1, advancing the current table's action
        /// counter.
        /// </summary>
        private void bc_SqlRowsCopied(Object sender, SqlRowsCopiedEventArgs e)
        {
            // smallest unit of meaure is set to 1 as well
            IncrementActionProgress();
        }

        public event StageChangeEventHandler StageChangeEvent;
        /// <summary>
        /// Stores the stage before raising the event, so Stage already shows the new value inside
        /// handlers. The handler is copied to a local so a concurrent unsubscribe cannot null it
        /// between the check and the call.
        /// </summary>
        void OnStageChange(ConvertStage Stage)
        {
            m_stage = Stage;

            StageChangeEventHandler e = StageChangeEvent;
            if (e != null)
            {
                e(this, new StageChangeEventArgs(Stage));
            }
        }

        public event ProgressChangeEventHandler ConversionProgressChangeEvent;
        private ProgressChangeEventArgs m_conversionprogress;
        void OnConversionProgressChange(ProgressChangeEventArgs e)
        {
            ProgressChangeEventHandler x = ConversionProgressChangeEvent;
            if (x != null)
            {
                x(this, e);
            }
        }
        /// <summary>
        /// Requires m_conversionprogress, which DoConversion sets once the schema version has been
        /// checked.
        /// </summary>
        void IncrementConversionProgress()
        {
            m_conversionprogress.Progress++;
            OnConversionProgressChange(m_conversionprogress);
        }

        public event ProgressChangeEventHandler ActionProgressChangeEvent;
        private ProgressChangeEventArgs m_actionprogress;
        void OnActionProgressChange(ProgressChangeEventArgs e)
        {
            ProgressChangeEventHandler x = ActionProgressChangeEvent;
            if (x != null)
            {
                x(this, e);
            }
        }
        /// <summary>
        /// Requires m_actionprogress, which each DoConversion step replaces before incrementing.
        /// Calling it before the first step would dereference null.
        /// </summary>
        void IncrementActionProgress()
        {
            m_actionprogress.Progress++;
            OnActionProgressChange(m_actionprogress);
        }

        public event StatusChangeEventHandler StatusChangeEvent;
        /// <summary>
        /// Every status is logged at INFO and kept as Status, so after DoConversion returns, Status
        /// holds the last message, whether an error or the success text.
        /// </summary>
        void OnStatusChange(String Status)
        {
            m_status = Status;
            LogUtility.Log(LogLev.INFO, Status);

            StatusChangeEventHandler e = StatusChangeEvent;
            if (e != null)
            {
                e(this, new StatusChangeEventArgs(Status));
            }
        }
    }
}
