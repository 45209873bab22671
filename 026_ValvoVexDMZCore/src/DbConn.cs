/*
 * Wraps ADO.NET connections to MySQL or SQL Server, chosen from a settings dictionary, and builds
 * engine-specific SQL text. Connect tries the configured connection-string options with retries
 * and registers the instance as PrimaryConn. Connect2 and the read-only path open further
 * connections, and Disconnect or Dispose closes all of them. Reads and writes go through
 * DoRead_DS, DoRead_DR and DoExec, which retry SQL Server deadlocks through
 * ExecuteSqlActionWithRetry, log timing, and turn a final exception into a reason string with a
 * null or false result. Returned readers stay open until a consuming helper (XML, HTML, CSV,
 * scalar, hashtable) or the caller closes them; static validators check user-built SELECT text.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Linq;
using System.Text.RegularExpressions;
using System.Text;
using System.Threading;
using System.Web;

using MySql.Data.MySqlClient;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;
using ValvoVex.DMZ.Core.Cryptography;
using ValvoVex.DMZ.Core.Data;
using ValvoVex.DMZ.Crosscutting.Contracts;

namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// Each instance holds up to three live connections (primary m_conn1, secondary m_conn2 and the
    /// lazily opened _connReadOnly) plus the last command and affected-row count. Callers therefore
    /// share state whenever they share an instance.
    /// </summary>
    public class DbConn : TechBase, IDataConnection, IQueryFormatter, IQueryExecuter, IRecordsetFactory, IDisposable
    {
        /// <summary>
        /// During an HTTP request that has session state, the primary connection is stored per
        /// session under "PrimaryConn". Outside a request, or when no session is available, it
        /// lives in the static g_PrimaryConn shared by the whole process. Getter and setter use the
        /// same test, so a value set in one context is not seen from the other.
        /// </summary>
        public static DbConn PrimaryConn
        {
            get
            {
                if (HttpContext.Current == null || HttpContext.Current.Session == null) return g_PrimaryConn;
                return (DbConn)HttpContext.Current.Session["PrimaryConn"];
            }
            set
            {
                if (HttpContext.Current == null || HttpContext.Current.Session == null)
                    g_PrimaryConn = value;
                else
                    HttpContext.Current.Session["PrimaryConn"] = value;
            }
        }

        /// <summary>
        /// SQL Server error number for a transaction chosen as a deadlock victim;
        /// IsSqlDeadlockException compares SqlException.Number against it.
        /// </summary>
        public const int SQLSERVER_ERROR_DEADLOCK = 1205;
        /// <summary>
        /// Total attempts made by ExecuteSqlActionWithRetry, counting the first try, so at most two
        /// retries follow a deadlock.
        /// </summary>
        public const int MAX_QUERY_TRIES = 3;

        /// <summary>
        /// Only SQL Server deadlocks count as retryable. A MySQL exception is not a SqlException,
        /// so it is rethrown on the first failure.
        /// </summary>
        private static bool IsRetryableError(Exception ex)
        {
            return IsSqlDeadlockException(ex);
        }

        public static bool IsSqlDeadlockException(Exception ex)
        {
            var sqlException = ex as SqlException;
            return sqlException != null && sqlException.Number == SQLSERVER_ERROR_DEADLOCK;
        }

        /// <summary>
        /// Sleeps a random 100–499 ms (Random.Next excludes the upper bound). A fresh Random seeded
        /// from the high-resolution timestamp makes callers that retry at the same moment less
        /// likely to wake together and collide again.
        /// </summary>
        public static void PauseBeforeDatabaseRetry()
        {
            Thread.Sleep(new Random((int)Stopwatch.GetTimestamp()).Next(100, 500));
        }

        /// <summary>
        /// Fallback slot for PrimaryConn when no session exists; one slot for the whole process.
        /// </summary>
        private static DbConn g_PrimaryConn;

        /// <summary>
        /// Threshold for DumpDS and DumpDR, which build and log their text only when the requested
        /// level compares less than or equal to this value. It is volatile so that a change made on
        /// one thread is seen by the others.
        /// </summary>
        [CLSCompliant(false)] public volatile LogLev DebugLevel = LogLev.AllDebug;

        // Database Engine
        public SIDBEngine Engine;


        /// <summary>
        /// Key used by UnencryptValueIfNeeded, fetched once in the constructor through
        /// GetDBEncryptionKey.
        /// </summary>
        private string m_DBEncryptionKey = string.Empty;

        // Native database connection/command objects
        private DbConnection m_conn1;
        /// <summary>
        /// Secondary connection opened by Connect2 and used only by DoRead_DR2.
        /// </summary>
        private DbConnection m_conn2;
        /// <summary>
        /// Read-only connection, created on first demand by GetReadOnlyConnection and reused until
        /// Disconnect.
        /// </summary>
        private DbConnection _connReadOnly;
        /// <summary>
        /// Command of the most recent DoRead_DR or DoExec call, exposed as LastCommand. Every call,
        /// and every retry within a call, replaces it.
        /// </summary>
        private DbCommand m_command;

        /// <summary>
        /// Row count from the last ExecuteNonQuery that returned, -1 until then. A failing DoExec
        /// leaves the previous value in place.
        /// </summary>
        private int m_affectedRows = -1;
        /// <summary>
        /// Settings read by Host and by every connection method. Stays null when the constructor
        /// receives null settings.
        /// </summary>
        private SILDictionary<string, string> m_settings;

        #region Construction

        /// <summary>
        /// Engine is chosen by an exact, case-sensitive match of settings["Engine"] against
        /// "MySQL", "SQLServer" or "VistaDB". Any other value leaves Engine at its default, which
        /// DoRead_DS treats as having no connection. With null settings the constructor returns
        /// early and m_settings stays null, so Host and the Connect methods require settings to
        /// have been passed.
        /// </summary>
        public DbConn(SILDictionary<string, string> settings)
        {
            // ProviderName (from TechBase) prefixes the error messages built by Connect,
            // Disconnect and the read methods.
            ProviderName = "ValvoVexTech.MySQL";

            // The key is loaded before the null check, so it is set even when no settings are
            // given.
            m_DBEncryptionKey = GetDBEncryptionKey();

            if (settings == null) return;

            m_settings = settings;

            if (settings["Engine"] == "MySQL")
            {
                Engine = SIDBEngine.MySQL;
                return;
            }

            if (settings["Engine"] == "SQLServer")
            {
                Engine = SIDBEngine.SQLServer;
                return;
            }

            if (settings["Engine"] == "VistaDB")
            {
                Engine = SIDBEngine.VistaDB;
                return;
            }
        }

        #endregion // Construction

        #region Properties

        /// <summary>
        /// Only the primary connection is checked. After a failed Connect, m_conn1 can hold a
        /// connection object whose Open threw, so the state test is needed besides the null test.
        /// </summary>
        public bool IsOpen
        {
            get
            {
                if (m_conn1 == null) return false;
                if (m_conn1.State != ConnectionState.Open) return false;
                return true;
            }
        }

        /// <summary>
        /// The primary connection itself, or null before Connect.
        /// </summary>
        public DbConnection TrueConnection => m_conn1;

        public DbCommand LastCommand => m_command;

        public int LastUpdateAffectedRows => m_affectedRows;

        /// <summary>
        /// Returns the "Server" setting, or an empty string when that key is absent.
        /// </summary>
        public string Host
        {
            get
            {
                if (m_settings.ContainsKey("Server"))
                {
                    return m_settings["Server"];
                }
                return string.Empty;
            }
        }

        #endregion // Properties

        #region READ

        /// <summary>
        /// ReadValue returns an empty string when there are no rows, when the value is NULL, or on
        /// error. The result is -1 whenever IsNumeric does not accept the text, so a stored -1
        /// looks the same as a rejected value.
        /// </summary>
        public int ReadValueAsInt(string query, Dictionary<string, object> parameters = null)
        {
            string value = ReadValue(query, parameters);
            if (IsNumeric(value))
            {
                return int.Parse(value);
            }
            return -1;
        }

        /// <summary>
        /// Builds one text dump of every table, row and column of the DataSet and logs it as a
        /// single entry at LogAtLevel. All work is skipped when that level is above DebugLevel.
        /// Rows are numbered from 1 within each table, and each table ends with the milliseconds
        /// spent formatting it.
        /// </summary>
        public void DumpDS(LogLev LogAtLevel, DataSet DS)
        {
            StringBuilder dumpstr = null;
            int rowcount = 0;
            string linePrefix = "";
            int startms = 0;
            int endms = 0;
            //Check Debug Level First
            if (LogAtLevel <= DebugLevel)
            {
                dumpstr = new StringBuilder();
                if (DS == null)
                {
                    dumpstr.Append("Dataset is NULL!");
                }
                else
                {
                    //Loop tables
                    dumpstr.Append("Dataset dump follows...");
                    foreach (DataTable DT in DS.Tables)
                    {
                        dumpstr.Append(Environment.NewLine + "   Now displaying table '" + DT.TableName + "'...");
                        rowcount = 0;
                        startms = Environment.TickCount;
                        foreach (DataRow DR in DT.Rows)
                        {
                            rowcount++;
                            linePrefix = Environment.NewLine + "   " + rowcount.ToString() + ": ";
                            dumpstr.Append(linePrefix + "Row #" + rowcount.ToString() + " dump follows...");
                            //Loop columns
                            foreach (DataColumn DC in DT.Columns)
                            {
                                // DR[DC].ToString() renders DBNull as an empty string, so NULL and
                                // empty text look the same in the dump.
                                dumpstr.Append(linePrefix + DC.ColumnName + "=" + DR[DC].ToString());
                            }
                        }
                        endms = Environment.TickCount - startms;
                        dumpstr.Append(Environment.NewLine + "...dumped in " + endms.ToString() + "ms");
                    }
                }
                //OK, Log it
                LogUtility.Log(LogAtLevel, "ValvoVexTech.DbConn:DumpDS " + dumpstr.ToString());
            }
        }

        /// <summary>
        /// Consumes the reader: it reads every remaining row and then closes it, so the reader
        /// cannot be used afterwards. If reading throws, a warning is logged, Close is skipped, and
        /// the partial text built so far is still logged.
        /// </summary>
        public void DumpDR(LogLev LogAtLevel, IDataReader DR)
        {
            StringBuilder dumpstr = null;
            int rowcount = 0;
            string linePrefix = "";
            int startms = 0;
            int endms = 0;
            int colindex = 0;
            //Check Debug Level First
            if (LogAtLevel <= DebugLevel)
            {
                dumpstr = new StringBuilder();
                if (DR == null)
                {
                    dumpstr.Append("Datareader is NULL!");
                }
                else
                {
                    try
                    {
                        dumpstr.Append("Datareader dump follows...");
                        startms = Environment.TickCount;
                        while (DR.Read())
                        {
                            rowcount++;
                            linePrefix = Environment.NewLine + "   " + rowcount.ToString() + ": ";
                            dumpstr.Append(linePrefix + "Row #" + rowcount.ToString() + " dump follows...");
                            //Loop columns
                            for (colindex = 0; colindex < DR.FieldCount; colindex++)
                            {
                                dumpstr.Append(linePrefix + DR.GetName(colindex) + "=" + DR.GetValue(colindex).ToString());
                            }
                        }
                        endms = Environment.TickCount - startms;
                        dumpstr.Append(Environment.NewLine + "...dumped in " + endms.ToString() + "ms");
                        DR.Close();
                    }
                    catch (Exception ex)
                    {
                        LogUtility.Log(LogLev.Warning, "ValvoVexTech.DbConn:DumpDR caught exception: " + ex.ToString());
                    }
                }
                //OK, Log it
                LogUtility.Log(LogAtLevel, "ValvoVexTech.DbConn:DumpDR " + dumpstr.ToString());
            }
        }

        /// <summary>
        /// Defaults IgnoreDate to true, so DateTime columns go through FixSlashSlashColonColon.
        /// </summary>
        public string DRRow2XML(IDataReader DR)
        {
            return DRRow2XML(DR, true);
        }

        /// <summary>
        /// Turns the current row into a flat run of elements, one per column, named after the
        /// column exactly as it comes. An empty or NULL value gives "&lt;Name /&gt;"; any other
        /// value passes through UnencryptValueIfNeeded and XHTMLClean. An exception while reading a
        /// field yields the empty element instead of stopping the row. Example: ID=5 and Note=NULL
        /// give an &lt;ID&gt; element holding the cleaned value followed by "&lt;Note /&gt;".
        /// </summary>
        public string DRRow2XML(IDataReader DR, bool IgnoreDate)
        {
            int fieldindex = 0;
            var outputBuffer = new StringBuilder();
            //Check for Data
            if (DR != null)
            {
                //Loop record Columns
                for (fieldindex = 0; fieldindex < DR.FieldCount; fieldindex++)
                {
                    try
                    {
                        if (string.IsNullOrEmpty(DR[fieldindex].ToString()))
                        {
                            outputBuffer.Append("<" + DR.GetName(fieldindex) + " />");
                        }
                        else
                        {
                            if (IgnoreDate) // We really want to avoid this if possible, because MySQL/Net barfs 24:xx:xx on a datatime field
                            {
                                if (DR[fieldindex] is DateTime)
                                {
                                    outputBuffer.Append("<" + DR.GetName(fieldindex) + ">" + FixSlashSlashColonColon((DateTime)DR[fieldindex]) + "</" + DR.GetName(fieldindex) + ">");
                                }
                                else
                                {
                                    outputBuffer.Append("<" + DR.GetName(fieldindex) + ">" + XHTMLClean(UnencryptValueIfNeeded(DR[fieldindex].ToString())) + "</" + DR.GetName(fieldindex) + ">");
                                }
                            }
                            else
                            {
                                // With IgnoreDate false, every value, DateTime included, is
                                // rendered by ToString in the current culture before cleaning.
                                outputBuffer.Append("<" + DR.GetName(fieldindex) + ">" + XHTMLClean(UnencryptValueIfNeeded(DR[fieldindex].ToString())) + "</" + DR.GetName(fieldindex) + ">");
                            }
                        }
                    }
                    catch (Exception)
                    {
                        outputBuffer.Append("<" + DR.GetName(fieldindex) + " />");
                    }

                }
            }
            return outputBuffer.ToString();
        }

        public Hashtable DoRead_VertHashtable(string query, Dictionary<string, object> parameters)
        {
            string reason;
            return DoRead_VertHashtable(query, parameters, out reason);
        }

        /// <summary>
        /// Reads a two-column result into pairs, with column 0 as the key and column 1 as the
        /// value. A duplicate key makes Hashtable.Add throw ArgumentException, which propagates
        /// after the finally block closes the reader. When the query fails, DR is null, an empty
        /// table is returned and reason carries the error.
        /// </summary>
        public Hashtable DoRead_VertHashtable(string query, Dictionary<string, object> parameters, out string reason)
        {
            IDataReader DR = DoRead_DR(query, parameters, out reason);
            var results = new Hashtable();
            //Check for Data
            if (DR != null)
            {
                try
                {
                    while (DR.Read())
                    {
                        results.Add(DR[0], DR[1]);
                    }
                }
                finally
                {
                    DR.Close();
                }
            }
            return results;
        }

        /// <summary>
        /// Returns a space-padded LIKE or NOT LIKE predicate. Example on MySQL with the defaults:
        /// "f.Name" and "a_b*" give " &lt;f&gt;.&lt;Name&gt; LIKE 'a\_b%' ", where each name part
        /// is escaped by FormatName, the underscore becomes literal and * becomes %. Only the first
        /// two dot-separated parts of a column name are kept. SQL Server gets an explicit ESCAPE
        /// '\' because its LIKE has no default escape character; MySQL uses backslash by default.
        /// </summary>
        public string BuildLikeForSQL(string columnname, string matchstr, bool bEscapeColumnName = true, bool bEscapeAndConvertMatchString = true, bool bQuoteMatchString = true, bool bIsNotLike = false)
        {
            string lnExSS = string.Empty;
            if (bEscapeColumnName)
            {
                if (columnname.Contains("."))
                {
                    string[] cols = columnname.Split(new char[] { '.' });
                    columnname = FormatName(cols[0]) + "." + FormatName(cols[1]);
                }
                else
                    columnname = FormatName(columnname);
            }

            if (Engine == SIDBEngine.SQLServer)
                lnExSS = " ESCAPE '\\'";

            if (bEscapeAndConvertMatchString)
                matchstr = WindowsSearchToMySQLSearch(matchstr).Replace("'", "''");

            return " " + columnname + " " + (bIsNotLike ? "NOT LIKE" : "LIKE") + " " + (bQuoteMatchString ? "'" + matchstr + "'" : matchstr) + lnExSS + " ";
        }

        /// <summary>
        /// Escape underscores, square brackets (SQL Server only), or percent signs in MySQL or SQL Server LIKE search values, to search for and return those characters literally
        /// </summary>
        /// <param name="matchstr"></param>
        /// <returns></returns>
        string EscapeLikeForSQL(string matchstr)
        {
            //Must be first two in order to avoid extraneous backslashes
            if (Engine == SIDBEngine.SQLServer) matchstr = matchstr.Contains("\\") ? matchstr.Replace("\\", "\\\\") : matchstr;
            else if (Engine == SIDBEngine.MySQL) matchstr = matchstr.Contains("\\") ? matchstr.Replace("\\", "\\\\\\\\") : matchstr;

            //Then do the others
            matchstr = matchstr.Contains("%") ? matchstr.Replace("%", "\\%") : matchstr;
            // Backslashes were already doubled (SQL Server) or quadrupled (MySQL, whose
            // string-literal parsing halves them once before LIKE halves them again), so the
            // backslashes added for % and _ are not doubled a second time. Example on SQL Server:
            // "50%_[x]" becomes "50\%\_\[x\]".
            matchstr = matchstr.Contains("_") ? matchstr.Replace("_", "\\_") : matchstr;
            // Square brackets form character classes only in SQL Server LIKE, so they are escaped
            // only there.
            if (Engine == SIDBEngine.SQLServer)
            {
                matchstr = matchstr.Contains("[") ? matchstr.Replace("[", "\\[") : matchstr;
                matchstr = matchstr.Contains("]") ? matchstr.Replace("]", "\\]") : matchstr;
            }

            return matchstr;
        }

        /// <summary>
        /// Converts Windows-style wildcards to LIKE wildcards for either engine. Existing %, _ and
        /// (on SQL Server) brackets are escaped first, so afterwards only the input's * and ? act
        /// as wildcards. Example: "report?*.*" loses its final ".*" to become "report?*", and the
        /// replacements turn it into "report_%".
        /// </summary>
        private string WindowsSearchToMySQLSearch(string searchstr)
        {
            //escape underscores and square brackets to hide them from the next steps
            searchstr = EscapeLikeForSQL(searchstr);

            //The *.* in Windows is the same as an * in SQL: it's unnecessary and SQL doesn't like it
            //So remove it at the end
            if (searchstr.EndsWith("*.*")) searchstr = searchstr.Substring(0, Math.Min(searchstr.Length - 2, searchstr.Length));

            //convert Windows wildcards into real MySQL wildcards
            if (searchstr.Contains("*")) searchstr = searchstr.Replace("*", "%");
            // Because ? is replaced after the escaping step, the _ it becomes stays unescaped and
            // matches any single character, while underscores from the input stay literal.
            if (searchstr.Contains("?")) searchstr = searchstr.Replace("?", "_"); //single character

            return searchstr;
        }

        /// <summary>
        /// Obtain the ProviderFactory for the current database engine (MySQL or SQL Server; null otherwise).
        /// </summary>
        public DbProviderFactory ProviderFactory {
            // Null for VistaDB or an unset engine. CreateConnection and every Format/Escape helper
            // receive this value as it is.
            get {
                return Engine == SIDBEngine.MySQL
                    ? (DbProviderFactory)MySqlClientFactory.Instance
                    : Engine == SIDBEngine.SQLServer
                        ? (DbProviderFactory)SqlClientFactory.Instance
                        : null;
            }
        }

        /// <summary>
        /// Builds the failover order for the normal connection: OptionA, then OptionB, then
        /// OptionC, each included only when its setting is not null.
        /// </summary>
        private bool MakeConnection(out DbConnection conn)
        {
            var validOptionNames = new List<string>();
            if (m_settings["OptionA"] != null) validOptionNames.Add("OptionA");
            if (m_settings["OptionB"] != null) validOptionNames.Add("OptionB");
            if (m_settings["OptionC"] != null) validOptionNames.Add("OptionC");

            return MakeConnection(out conn, validOptionNames);
        }

        /// <summary>
        /// Uses OptionRO alone and only when it is non-empty. Otherwise the list is empty, and
        /// MakeConnection logs an error and returns false.
        /// </summary>
        private bool MakeReadOnlyConnection(out DbConnection conn)
        {
            var validOptionNames = new List<string>();
            if (!string.IsNullOrEmpty(m_settings["OptionRO"])) validOptionNames.Add("OptionRO");
            return MakeConnection(out conn, validOptionNames);
        }

        /// <summary>
        /// Runs RetryCount + 1 rounds. Each round tries the options in list order and returns true
        /// on the first connection that opens. An option is attempted only when m_settings contains
        /// its key. Each failed attempt is followed by a 10 ms sleep, and each full round by
        /// RetryPause ms. Example: RetryCount 2 with two options allows six attempts. A null
        /// RetryCount or RetryPause converts to 0; non-numeric text makes Convert.ToInt32 throw
        /// FormatException.
        /// </summary>
        private bool MakeConnection(out DbConnection conn, List<string> options)
        {
            conn = null;

            int retryCount = Convert.ToInt32(m_settings["RetryCount"]);
            int retryPause = Convert.ToInt32(m_settings["RetryPause"]);
            if (options.Count == 0)
            {
                LogUtility.Log(LogLev.Error, "ValvoVexTech.DbConn:MakeConnection Missing connection string options");
                return false;
            }

            for (int q = 0; q <= retryCount; q++)
            {
                if (q > 0)
                {
                    LogUtility.Log(LogLev.MoreDebug, "ValvoVexTech.DbConn:MakeConnection Trying connection sequence again, attempt " + (q + 1) + ".");
                }
                for (int i = 0; i < options.Count; i++)
                {
                    string optName = options[i];

                    if (m_settings.ContainsKey(optName))
                    {
                        // Combines the option value with the Server, Database, User and Password
                        // settings for the current Engine.
                        var connectionStr = DatabaseExtension.CreateConnectionString(Engine, m_settings[optName], m_settings["Server"], m_settings["Database"], m_settings["User"], m_settings["Password"]);
                        try
                        {
                            conn = DatabaseExtension.CreateConnection(ProviderFactory, connectionStr);
                            conn.Open();
                            return true;
                        }
                        catch (Exception e)
                        {
                            LogUtility.Log(LogLev.Error, "ValvoVexTech.DbConn:MakeConnection Could not open connection using '" + optName + "'");
                            LogUtility.LogException(LogLev.Error, "ValvoVexTech.DbConn:MakeConnection", e);
                            // The failed string is logged only at AllDebug, with the password
                            // replaced by the output of SafelyDescribePassword instead of the
                            // stored value.
                            LogUtility.Log(LogLev.AllDebug, "ValvoVexTech.DbConn:MakeConnection Failed with connection string: " + DatabaseExtension.CreateConnectionString(Engine, m_settings[optName], m_settings["Server"], m_settings["Database"], m_settings["User"], SafelyDescribePassword(m_settings["Password"])));
                            // On the last option of the last round the method returns at once,
                            // skipping both sleeps.
                            if (q + 1 > retryCount && i + 1 == options.Count)
                            {
                                return false;
                            }
                        }
                        Thread.Sleep(10);
                    }
                }
                Thread.Sleep(retryPause);
            }
            return false;
        }

        /// <summary>
        /// Returns the cached read-only connection if one exists; otherwise it tries to open one
        /// from OptionRO. When OptionRO is empty or opening fails, it returns the primary m_conn1,
        /// so read-only callers still run on the main connection. A failed attempt is repeated on
        /// every later call, each time through the full MakeConnection retry loop.
        /// </summary>
        private DbConnection GetReadOnlyConnection()
        {
            if (_connReadOnly != null)
            {
                LogUtility.Log(LogLev.AllDebug, "DbConn.GetReadOnlyConnection: Using existing readonly connection");
                return _connReadOnly;
            }

            if (!string.IsNullOrEmpty(m_settings["OptionRO"]))
            {
                if (MakeReadOnlyConnection(out _connReadOnly))
                {
                    LogUtility.Log(LogLev.AllDebug, "DbConn.GetReadOnlyConnection: Using new readonly connection");
                    return _connReadOnly;
                }
                // A failed attempt can leave the out variable holding a connection whose Open
                // threw, so that object is disposed and cleared before the fallback.
                _connReadOnly?.Dispose();
                _connReadOnly = null;
            }
            LogUtility.Log(LogLev.AllDebug, "DbConn.GetReadOnlyConnection: No readonly connection parameters set, or unable to establish readonly connection; using primary connection");
            
            return m_conn1;
        }

        #endregion // READ

        #region WRITE

        #region Connect/Disconnect

        public bool Connect()
        {
            string reasonNotUsed;
            return Connect(out reasonNotUsed);
        }

        /// <summary>
        /// On success the instance becomes PrimaryConn for the current session or for the process.
        /// On failure errorMessage holds only a short text; the detailed cause is in the log.
        /// </summary>
        public bool Connect(out string errorMessage)
        {
            errorMessage = string.Empty;
            if (MakeConnection(out m_conn1))
            {
                PrimaryConn = this;
                return true;
            }
            errorMessage = ProviderName + ".Connect: Could not connect to database.";
            return false;
        }

        public bool Connect2()
        {
            string reasonNotUsed;
            return Connect2(out reasonNotUsed);
        }

        /// <summary>
        /// Opens m_conn2 with the same options and retries as Connect, without touching
        /// PrimaryConn.
        /// </summary>
        public bool Connect2(out string errorMessage)
        {
            errorMessage = string.Empty;
            if (MakeConnection(out m_conn2))
            {
                return true;
            }
            errorMessage = ProviderName + ".Connect2: Could not connect to database.";
            return false;
        }

        /// <summary>
        /// Opens the primary connection from OptionN alone. Unlike Connect, it does not register
        /// the instance as PrimaryConn and reports no error text.
        /// </summary>
        public bool ConnectNonPool()
        {
            List<string> validOptionNames = new List<string>();
            if (m_settings["OptionN"] != null) validOptionNames.Add("OptionN");

            return MakeConnection(out m_conn1, validOptionNames);
        }

        public bool Disconnect()
        {
            string reasonNotUser;
            return Disconnect(out reasonNotUser);
        }

        /// <summary>
        /// Closes and disposes the primary, secondary and read-only connections in that order,
        /// clearing each field. PrimaryConn is cleared only when it still points to this instance.
        /// If closing throws, the exception is logged, errorMessage is filled and false is
        /// returned; connections later in the order are left as they were.
        /// </summary>
        public bool Disconnect(out string errorMessage)
        {
            errorMessage = string.Empty;
            try
            {
                if (m_conn1 != null)
                {
                    m_conn1.Close();
                    m_conn1.Dispose();
                    m_conn1 = null;
                    //Nullify this instance if the connection is closed
                    if (ReferenceEquals(PrimaryConn, this)) PrimaryConn = null;
                }

                if (m_conn2 != null)
                {
                    m_conn2.Close();
                    m_conn2.Dispose();
                    m_conn2 = null;
                }

                if (_connReadOnly != null)
                {
                    _connReadOnly.Close();
                    _connReadOnly.Dispose();
                    _connReadOnly = null;
                }
                return true;
            }
            catch (Exception e)
            {
                LogUtility.Log(LogLev.Error, String.Format("ValvoVexTech.DbConn:Disconnect Could not close connection, exception: {0}", e));
                errorMessage = string.Format("{0}.Disconnect: Could not close connection, exception: {1}", ProviderName, e);
                return false;
            }
        }

        #endregion // Connect/Disconnect

        #region Locks

        /// <summary>
        /// Runs the engine-specific lock SQL from DatabaseExtension on the primary connection. Only
        /// a scalar result of exactly 1 counts as success; 0, NULL, any other value or a query
        /// error give false. TestLock and ReleaseLock follow the same rule.
        /// </summary>
        public bool GetLock(string name, int timeout)
        {
            return ReadValueAsInt(DatabaseExtension.GetLockSQL(m_conn1, name, timeout), null) == 1;
        }

        public bool TestLock(string name)
        {
            return ReadValueAsInt(DatabaseExtension.TestLockSQL(m_conn1, name), null) == 1;
        }

        public bool ReleaseLock(string name)
        {
            return ReadValueAsInt(DatabaseExtension.ReleaseLockSQL(m_conn1, name), null) == 1;
        }

        #endregion // Locks

        /// <summary>
        /// Runs through DoExec on m_conn1. MySQL and SQL Server temporary tables belong to the
        /// connection that created them, so later reads must also use m_conn1. DoRead_DR2 and a
        /// successfully opened read-only connection cannot see the table.
        /// </summary>
        public bool CreateTemporaryTable(string name, string tabledef, string modifier)
        {
            return DoExec(DatabaseExtension.CreateTempTableSQL(m_conn1, name, tabledef, modifier));
        }

        public bool DropTemporaryTable(string name)
        {
            return DoExec(DatabaseExtension.DropTempTableSQL(m_conn1, name));
        }

        public string FormatName(string name)
        {
            return EscapeName(name);
        }

        /// <summary>
        /// These helpers pass ProviderFactory, which is null for VistaDB or an unset engine.
        /// </summary>
        public string FormatTempTableName(string name)
        {
            return DatabaseExtension.FormatTempTableName(ProviderFactory, name);
        }

        public string FormatParameterName(string name)
        {
            return DatabaseExtension.FormatParameterName(ProviderFactory, name);
        }

        /// <summary>
        /// Wraps the value escaped by EscapeValue in single quotes for use as a SQL literal.
        /// </summary>
        public string QuoteValue(string value)
        {
            return "'" + EscapeValue(value) + "'";
        }

        public string EscapeName(string name)
        {
            return DatabaseExtension.EscapeName(ProviderFactory, name);
        }

        public string EscapeValue(string val)
        {
            return DatabaseExtension.EscapeValue(ProviderFactory, val);
        }

        /// <summary>
        /// Wraps any SELECT in an outer query that returns one page; offset is zero-based. Example:
        /// offset 20 and pagesize 10 give LIMIT 20,10 on MySQL and RowNumber BETWEEN 21 AND 30 on
        /// the ROW_NUMBER branch, which are rows 21–30 in both cases. A null or empty orderby
        /// throws ApplicationException.
        /// </summary>
        public string ResultPage(string sql, string orderby, int offset, int pagesize)
        {
            if (Engine == SIDBEngine.MySQL)
            {
                if (orderby != null && orderby != string.Empty)
                {
                    return string.Format(@"SELECT * FROM ( {0} ) AS unset ORDER BY {3} LIMIT {1},{2};", sql, offset, pagesize, orderby);
                }
                else
                {
                    throw new ApplicationException("Paging support must have a sort order.");
                }
            }
            // Every engine whose enum value is above MySQL takes this ROW_NUMBER form, which is
            // SQL Server syntax.
            if (Engine > SIDBEngine.MySQL)
            {
                if (orderby != null && orderby != string.Empty)
                {
                    return string.Format(
                        @"WITH FolderPager AS ( 
	SELECT *, ROW_NUMBER() OVER (ORDER BY {3}) AS RowNumber 
	FROM ( {0} ) AS unset 
)
SELECT * FROM FolderPager WHERE RowNumber BETWEEN {1} AND {2}", sql, offset + 1, offset + pagesize, orderby);
                }
                else
                {
                    throw new ApplicationException("Paging support must have a sort order.");
                }
            }
            throw new ApplicationException("This DB engine does not have paging support.");
        }

        /// <summary>
        /// Pages in two steps. The inner query selects only innerselect (default "ID") from table
        /// with innerjoin and where, then orders and pages it. The outer query joins that page back
        /// to table on ID to fetch outerselect with outerjoin, so the inner selection must expose a
        /// column named ID. The where argument must carry its own WHERE keyword, since none is
        /// added here.
        /// </summary>
        public string ResultPage(string outerselect, string table, string outerjoin, string innerselect, string innerjoin, string where, string orderby, int offset, int pagesize)
        {
            if (string.IsNullOrEmpty(innerselect))
            {
                innerselect = "ID";
            }
            if (Engine == SIDBEngine.MySQL)
            {
                if (orderby != null && orderby != string.Empty)
                {
                    // STRAIGHT_JOIN makes MySQL join in the written order, reading the small Pager
                    // derived table first and looking up table rows for it.
                    return string.Format(@"SELECT STRAIGHT_JOIN {0} FROM ( 
	SELECT {3} FROM {1} {4} {5} ORDER BY {6} LIMIT {7},{8}
) Pager INNER JOIN {1} ON Pager.ID = {1}.ID {2}", outerselect, table, outerjoin, innerselect, innerjoin, where, orderby, offset, pagesize);
                }
                else
                {
                    throw new ApplicationException("Paging support must have a sort order.");
                }
            }
            if (Engine > SIDBEngine.MySQL)
            {
                if (orderby != null && orderby != string.Empty)
                {
                    // The final ORDER BY RowNumber keeps the page rows in sorted order, which the
                    // join alone does not guarantee.
                    return string.Format(
                            @"WITH Pager AS ( 
	SELECT {3}, ROW_NUMBER() OVER (ORDER BY {6}) AS RowNumber 
	FROM {1} {4} {5}
)
SELECT {0} FROM Pager INNER JOIN {1} ON Pager.ID = {1}.ID {2} WHERE RowNumber BETWEEN {7} AND {8} ORDER BY RowNumber ASC",
                            outerselect, table, outerjoin, innerselect, innerjoin, where, orderby, offset + 1, offset + pagesize);
                }
                else
                {
                    throw new ApplicationException("Paging support must have a sort order.");
                }
            }
            throw new ApplicationException("This DB engine does not have paging support.");
        }

        /// <summary>
        /// Same two-step shape as the paged ResultPage but without a row limit. An empty orderby
        /// becomes null, which string.Format renders as nothing, so no ORDER BY is emitted. On
        /// MySQL the ORDER BY sits inside the derived table; on the other branch it goes on the
        /// outer SELECT, since SQL Server rejects ORDER BY inside a CTE without TOP.
        /// </summary>
        public string ResultAll(string outerselect, string table, string outerjoin, string innerselect, string innerjoin, string where, string orderby)
        {
            var orderByClause = orderby == null || orderby == string.Empty ? null : $"ORDER BY {orderby}";

            if (Engine == SIDBEngine.MySQL)
            {
                return string.Format(@"SELECT STRAIGHT_JOIN {0} FROM ( 
	SELECT {3} FROM {1} {4} {5} {6}
) Pager INNER JOIN {1} ON Pager.ID = {1}.ID {2}", outerselect, table, outerjoin, innerselect, innerjoin, where, orderByClause);
            }
            if (Engine > SIDBEngine.MySQL)
            {
                return string.Format(
                    @"WITH Pager AS ( 
	SELECT {3}
	FROM {1} {4} {5}
)
SELECT {0} FROM Pager INNER JOIN {1} ON Pager.ID = {1}.ID {2} {6}",
                    outerselect, table, outerjoin, innerselect, innerjoin, where, orderByClause);
            }
            throw new ApplicationException("This DB engine does not have paging support.");
        }

        public string ResultAll(string sql, string orderby)
        {
            return ResultAll(sql, orderby, true);
        }

        /// <summary>
        /// With an orderby, wraps sql in an ordered outer query, capped at 1000 rows when bLimit is
        /// true (LIMIT on MySQL, TOP on the other branch). Without an orderby, sql is returned
        /// unchanged and no cap applies.
        /// </summary>
        public string ResultAll(string sql, string orderby, bool bLimit)
        {
            if (Engine == SIDBEngine.MySQL)
            {
                if (orderby != null && orderby != string.Empty)
                {
                    return String.Format(@"SELECT * FROM ( {0} ) AS unset ORDER BY {1} {2};", sql, orderby, bLimit ? "LIMIT 1000" : string.Empty);
                }
                return sql;
            }
            if (Engine > SIDBEngine.MySQL)
            {
                if (orderby != null && orderby != string.Empty)
                {
                    return String.Format(@"SELECT {2} * FROM ( {0} ) AS unset ORDER BY {1}", sql, orderby, bLimit ? "TOP 1000" : string.Empty);
                }
                return sql;
            }
            throw new ApplicationException("This DB engine does not have paging support.");
        }

        /// <summary>
        /// Only Descending gives "DESC"; every other enum value yields "ASC".
        /// </summary>
        public static string ParseSortOrder(string order, SILSortOrder deforder)
        {
            if (ParseSortOrderEnum(order, deforder) == SILSortOrder.Descending)
            {
                return "DESC";
            }
            return "ASC";
        }

        /// <summary>
        /// Matching is case-insensitive through ToUpper: "asc", "ascending" and "up" give
        /// Ascending, and "desc", "descending" and "down" give Descending. Null, empty or any other
        /// text returns defaultOrder; for example, "reverse" with a Descending default yields
        /// Descending.
        /// </summary>
        public static SILSortOrder ParseSortOrderEnum(string order, SILSortOrder defaultOrder)
        {
            if (string.IsNullOrEmpty(order)) return defaultOrder;
            switch (order.ToUpper())
            {
                case "ASCENDING":
                case "ASC":
                case "UP":
                {
                    return SILSortOrder.Ascending;
                }
                case "DESCENDING":
                case "DESC":
                case "DOWN":
                {
                    return SILSortOrder.Descending;
                }
                default:
                {
                    return defaultOrder;
                }
            }
        }

        /// <summary>
        /// Example: name "sp_x" with parameters "1,'a'" gives "CALL sp_x (1,'a')" on MySQL and
        /// "EXEC sp_x 1,'a'" on the other branch. Parameters are inserted exactly as given, so
        /// values must arrive already quoted and escaped.
        /// </summary>
        public string BuildSPCall(string name, string parameters)
        {
            if (Engine == SIDBEngine.MySQL)
            {
                return "CALL " + name + " (" + parameters + ")";
            }
            if (Engine > SIDBEngine.MySQL)
            {
                return "EXEC " + name + " " + parameters;
            }
            throw new ApplicationException("This DB engine does not have stored procedure support.");
        }

        /// <summary>
        /// Joins the arguments with a comma and no space. Zero arguments give an empty list, as in
        /// "CALL sp_x ()".
        /// </summary>
        public string BuildSPCall(string name, params string[] parameters)
        {
            return BuildSPCall(name, string.Join(",", parameters));
        }

        /// <summary>
        /// Execute the provided SQL query and obtain data in the form of a <see cref="DataSet"/>.
        /// </summary>
        /// <param name="query"></param>
        /// <param name="errorMessage"></param>
        /// <param name="parameters"></param>
        /// <param name="allowReadOnly"></param>
        /// <returns></returns>
        public DataSet GetDataSet(string query, Dictionary<string, object> parameters, out string errorMessage, bool allowReadOnly = false)
        {
            // allowReadOnly routes through GetReadOnlyConnection, which may fall back to the
            // primary connection.
            if (!allowReadOnly)
            {
                return DoRead_DS(query, parameters, out errorMessage);
            }
            else
            {
                return DoRead_DS_ReadOnly(query, parameters, out errorMessage);
            }
        }

        public DataSet DoRead_DS(string query, Dictionary<string, object> parameters = null)
        {
            string reason;
            return DoRead_DS(query, parameters, out reason);
        }

        private DataSet DoRead_DS_ReadOnly(string query, Dictionary<string, object> parameters, out string errorMessage)
        {
            var conn = GetReadOnlyConnection();
            return DoRead_DS(conn, query, parameters, out errorMessage);
        }

        public DataSet DoRead_DS(string query, Dictionary<string, object> parameters, out string errorMessage)
        {
            return DoRead_DS(m_conn1, query, parameters, out errorMessage);
        }

        /// <summary>
        /// Fills a new DataSet on the given connection inside the deadlock retry wrapper. Returns
        /// null with reason set when the engine is unset or the query still fails after retries.
        /// The log tag gains "_ReadOnly" only when conn is the cached read-only connection, so a
        /// read-only call that fell back to m_conn1 logs as a normal read. executedSql takes the
        /// adapter's command text so that errors show the SQL actually sent.
        /// </summary>
        private DataSet DoRead_DS(DbConnection conn, string query, Dictionary<string, object> parameters, out string reason)
        {
            var readonlyString = conn != null && ReferenceEquals(conn, _connReadOnly) ? "_ReadOnly" : "";
            var methodName = "DbConn" + ".DoRead_DS" + readonlyString;
            reason = string.Empty;
            // An unknown or missing engine leaves Engine at its default value, which is taken here
            // to mean no usable connection.
            if (Engine == default(SIDBEngine))
            {
                reason = "Could not run query '" + query + "': we have no open connection." ;
                LogUtility.Log(LogLev.Warning, methodName + ": " + reason);
                return null;
            }
            string executedSql = query;
            DataSet DS = null;
            try
            {
                // Each retry builds a new adapter and DataSet, so rows from a failed attempt never
                // reach the result.
                DS = ExecuteSqlActionWithRetry(
                    () => {
                        Stopwatch timer = new Stopwatch();
                        timer.Start();
                        DbDataAdapter DA = conn.CreateAdapter(query, parameters);
                        DataSet DS2 = new DataSet();
                        DA.Fill(DS2);
                        executedSql = DA.SelectCommand.CommandText;
                        timer.Stop();

                        // The logged row count comes from the first table only; further result
                        // sets are not counted.
                        int rowCount = DS2.Tables[0].Rows.Count;
                        LogUtility.Log(
                            LogLev.MoreDebug,
                            $"{methodName}: Executed query {DescribeQuery(executedSql, parameters)} OK in {timer.ElapsedMilliseconds}ms - {rowCount} row(s).");

                        return DS2;
                    },
                    (tryCount, maxRetries, ex) => {
                        LogUtility.Log(LogLev.Warning, $"{methodName}: caught retryable exception ({ex.Message}) on statement '{executedSql}'; retrying...");
                    });
            }
            catch (SqlException ex)
            {
                // A SqlException that arrives here includes a deadlock that outlasted all
                // MAX_QUERY_TRIES attempts; its error number is logged for diagnosis.
                LogUtility.Log(LogLev.Error, String.Format(methodName + ": caught SqlException with number {0} on statement '{1}'", ex.Number, executedSql));
                LogUtility.LogException(LogLev.Error, methodName, ex);
                reason = string.Format("{0}.{1} caught exception: {2}", ProviderName, "DoRead_DS", ex);
            }
            catch (Exception ex)
            {
                LogUtility.Log(LogLev.Error, methodName + ": caught exception on statement '" + executedSql + "'");
                LogUtility.LogException(LogLev.Error, methodName, ex);
                reason = string.Format("{0}.{1} caught exception: {2}", ProviderName, "DoRead_DS", ex );
            }

            return DS;
        }

        /// <summary>
        /// Wraps the record XML in a docTag element unless docTag is empty. Example: docTag "Files"
        /// and recordTag "File" give
        /// "&lt;Files&gt;&lt;File&gt;…&lt;/File&gt;&lt;FileRowCount&gt;n&lt;/FileRowCount&gt;&lt;/Files&gt;".
        /// Dates take the default FixSlashSlashColonColon path.
        /// </summary>
        public string DoRead_XML(string query, Dictionary<string, object> parameters, string recordTag, string docTag, out string reason)
        {
            if (docTag != "")
            {
                return "<" + docTag + ">" + DoRead_XML(query, parameters, recordTag, out reason) + "</" + docTag + ">";
            }
            else
            {
                return DoRead_XML(query, parameters, recordTag, out reason);
            }
        }

        public string DoRead_XML(string query, Dictionary<string, object> parameters, string recordTag)
        {
            string reasonNotUsed;
            return DoRead_XML(query, parameters, recordTag, true, out reasonNotUsed);
        }

        public string DoRead_XML(string query, Dictionary<string, object> parameters, string recordTag, out string reason)
        {
            return DoRead_XML(query, parameters, recordTag, true, out reason);
        }

        /// <summary>
        /// DR2XML closes the reader from DoRead_DR. When the query fails, DR is null, an empty
        /// string is returned and reason carries the error.
        /// </summary>
        public string DoRead_XML(string query, Dictionary<string, object> parameters, string recordTag, bool ignoreDateConversion, out string reason)
        {
            IDataReader DR = DoRead_DR(query, parameters, out reason);
            return DR2XML(ref DR, recordTag, ignoreDateConversion);
        }

        public string DR2XML(ref IDataReader DR)
        {
            return DR2XML(ref DR, "", true);
        }

        public string DR2XML(ref IDataReader DR, string RecordTag)
        {
            return DR2XML(ref DR, RecordTag, true);
        }

        /// <summary>
        /// Reads all remaining rows and closes the reader. Each row's columns come from DRRow2XML,
        /// wrapped in RecordTag when that is non-empty, and a row-count element follows. Example:
        /// RecordTag "File" over two rows gives
        /// "&lt;File&gt;…&lt;/File&gt;&lt;File&gt;…&lt;/File&gt;&lt;FileRowCount&gt;2&lt;/FileRowCount&gt;".
        /// An empty RecordTag runs all rows' columns together with no count. A null reader returns
        /// an empty string.
        /// </summary>
        public string DR2XML(ref IDataReader DR, string RecordTag, bool IgnoreDateConversion)
        {
            int startms = 0;
            int endms = 0;
            StringBuilder xmlData = null;
            int rowcount = 0;
            //Get Time
            startms = Environment.TickCount;
            string openRecordTag = RecordTag != "" ? "<" + RecordTag + ">" : "";
            string closeRecordTag = RecordTag != "" ? "</" + RecordTag + ">" : "";
            //Check for Data
            if (DR != null)
            {
                xmlData = new StringBuilder();
                while (DR.Read())
                {
                    xmlData.Append(openRecordTag);
                    xmlData.Append(DRRow2XML(DR, IgnoreDateConversion));
                    xmlData.Append(closeRecordTag);
                    rowcount++;
                }
                DR.Close();
                if (RecordTag != "")
                {
                    xmlData.Append("<" + RecordTag + "RowCount>" + rowcount.ToString() + "</" + RecordTag + "RowCount>");
                }
            }
            endms = Environment.TickCount - startms;
            LogUtility.Log(LogLev.MoreDebug, "ValvoVexTech.DbConn:DR2XML converted " + rowcount.ToString() + " row DataReader OK in " + endms.ToString() + "ms.");
            if (xmlData == null)
            {
                return string.Empty;
            }
            return xmlData.ToString();
        }

        public string DR2HTML(ref IDataReader DR)
        {
            return DR2HTML(ref DR, true, "", "", "", "", false);
        }

        /// <summary>
        /// Builds an HTML table from a reader and closes it. TABLE_Text adds attributes to
        /// &lt;TABLE&gt; and TR_Text to every data and header cell. ROW1_Text and ROW2_Text go on
        /// alternating data rows, and header rows always use ROW2_Text. Header cells are the data
        /// cell tag with TD changed to TH, plus a &lt;B&gt; wrapper. Unlike DRRow2XML, values do
        /// not pass through UnencryptValueIfNeeded. A null reader returns an empty string.
        /// </summary>
        public string DR2HTML(ref IDataReader DR, bool IgnoreDateConversion, string TABLE_Text, string TR_Text, string ROW1_Text, string ROW2_Text, bool SplitMaxMinAvg)
        {
            int startms = 0;
            int endms = 0;
            StringBuilder htmlData = null;
            int columnIndex = 0;
            int rowcount = 0;
            //Get Time
            startms = Environment.TickCount;
            //Define Row
            string HTML_FIELD_BEGIN_ROW_ONE = "";
            string HTML_FIELD_BEGIN_ROW_TWO = "";
            string HTML_FIELD_BEGIN_FIELD = "";
            string HTML_FIELD_END_FIELD = "</TD>";
            //Define Header
            string HTML_HEADER_BEGIN_FIELD = "";
            string HTML_HEADER_END_FIELD = "</B></TH>";
            string HTML_FIELD_END_ROW = "</TR>";
            //Handle Std vs Max Min Avg
            bool displayTR = false;
            string FieldName = "";
            string FieldStr = "";
            string LastStr = "";
            string BareName = "";
            string CalcName = "";
            string SizeUnit = "";
            //Check for Data
            if (DR != null)
            {
                htmlData = new StringBuilder();
                //Row Header
                if (ROW1_Text == "")
                {
                    HTML_FIELD_BEGIN_ROW_ONE = "<TR>";
                }
                else
                {
                    HTML_FIELD_BEGIN_ROW_ONE = "<TR " + ROW1_Text + ">";
                }
                if (ROW2_Text == "")
                {
                    HTML_FIELD_BEGIN_ROW_TWO = "<TR>";
                }
                else
                {
                    HTML_FIELD_BEGIN_ROW_TWO = "<TR " + ROW2_Text + ">";
                }
                //Field Header
                if (TR_Text == "")
                {
                    HTML_FIELD_BEGIN_FIELD = "<TD>";
                }
                else
                {
                    HTML_FIELD_BEGIN_FIELD = "<TD " + TR_Text + ">";
                }
                //Header Start
                HTML_HEADER_BEGIN_FIELD = HTML_FIELD_BEGIN_FIELD.Replace("<TD", "<TH") + "<B>";
                //Table Property
                if (TABLE_Text == "")
                {
                    htmlData.Append("<TABLE>\r\n");
                }
                else
                {
                    htmlData.Append("<TABLE " + TABLE_Text + ">\r\n");
                }
                // Split headers are used only when SplitMaxMinAvg is true and the column names,
                // taken together, carry all three of _Max, _Min and _Avg.
                if (SplitMaxMinAvg)
                {
                    displayTR = ContainsMaxMinAvg(DR);
                }
                //Column Header
                if (displayTR)
                {
                    //Begin Row One
                    htmlData.Append(HTML_FIELD_BEGIN_ROW_TWO + "\r\n");
                    // First header row: each run of adjacent flagged columns with the same bare
                    // name gets one centred cell spanning three columns, labelled with the bare
                    // name and unit; every other column gets a cell spanning both header rows.
                    // Example: CPU_Max_pct, CPU_Min_pct, CPU_Avg_pct and Host give "CPU (pct)"
                    // over three columns and "Host" over two rows, with Max, Min and Avg in the
                    // second row.
                    for (columnIndex = 0; columnIndex < DR.FieldCount; columnIndex++)
                    {
                        //Parse Field Name
                        FieldName = DR.GetName(columnIndex).ToString();
                        ParseFieldFlag(FieldName, ref BareName, ref CalcName, ref SizeUnit);
                        //Display Value
                        if (ContainsMaxMinAvg(FieldName))
                        {
                            // LastStr remembers only the previous group, so a bare name that
                            // reappears after a different group starts a new header cell.
                            if (BareName != LastStr)
                            {
                                //Create Field Top
                                if (SizeUnit == "")
                                {
                                    htmlData.Append(HTML_HEADER_BEGIN_FIELD.Replace(">", " colspan='3'><CENTER>") + BareName + "</CENTER>" + HTML_HEADER_END_FIELD + "\r\n");
                                }
                                else
                                {
                                    htmlData.Append(HTML_HEADER_BEGIN_FIELD.Replace(">", " colspan='3'><CENTER>") + BareName + " (" + SizeUnit + ")</CENTER>" + HTML_HEADER_END_FIELD + "\r\n");
                                }
                                LastStr = BareName;
                            }
                        }
                        else
                        {
                            //Create Single Field Top
                            htmlData.Append(HTML_HEADER_BEGIN_FIELD.Replace(">", " rowspan='2'>") + FieldName + HTML_HEADER_END_FIELD + "\r\n");
                        }
                    }
                    //End Row One
                    htmlData.Append(HTML_FIELD_END_ROW + "\r\n");
                    //Begin Row Two
                    htmlData.Append(HTML_FIELD_BEGIN_ROW_TWO + "\r\n");
                    // The second header row holds only the calculation names under the spanning
                    // cells; plain columns are already covered by their rowspan.
                    for (columnIndex = 0; columnIndex < DR.FieldCount; columnIndex++)
                    {
                        //Parse Field Name
                        FieldName = DR.GetName(columnIndex).ToString();
                        ParseFieldFlag(FieldName, ref BareName, ref CalcName, ref SizeUnit);
                        //Display Value
                        if (ContainsMaxMinAvg(FieldName))
                        {
                            //Create Field
                            htmlData.Append(HTML_HEADER_BEGIN_FIELD + CalcName + HTML_HEADER_END_FIELD + "\r\n");
                        }
                    }
                    //End Row Two
                    htmlData.Append(HTML_FIELD_END_ROW + "\r\n");
                }
                else
                {
                    htmlData.Append(HTML_FIELD_BEGIN_ROW_TWO + "\r\n");
                    for (columnIndex = 0; columnIndex < DR.FieldCount; columnIndex++)
                    {
                        htmlData.Append(HTML_HEADER_BEGIN_FIELD + DR.GetName(columnIndex).ToString() + HTML_HEADER_END_FIELD + "\r\n");
                    }
                    htmlData.Append(HTML_FIELD_END_ROW + "\r\n");
                }
                //Row Data
                while (DR.Read())
                {
                    // rowcount is zero for the first data row, so rows 1, 3, 5… get ROW1_Text and
                    // rows 2, 4, 6… get ROW2_Text.
                    if (rowcount % 2 == 0)
                    {
                        htmlData.Append(HTML_FIELD_BEGIN_ROW_ONE + "\r\n");
                    }
                    else
                    {
                        htmlData.Append(HTML_FIELD_BEGIN_ROW_TWO + "\r\n");
                    }
                    //Field Data
                    for (columnIndex = 0; columnIndex < DR.FieldCount; columnIndex++)
                    {
                        try
                        {
                            if (IgnoreDateConversion)
                            {
                                if (DR[columnIndex] is DateTime)
                                {
                                    FieldStr = FixSlashSlashColonColon((DateTime)DR[columnIndex]);
                                }
                                else
                                {
                                    FieldStr = XHTMLClean(DR[columnIndex].ToString());
                                }
                            }
                            else
                            {
                                FieldStr = XHTMLClean(DR[columnIndex].ToString());
                            }
                        }
                        catch (Exception)
                        {
                            FieldStr = "";
                        }
                        // Empty, NULL or unreadable values become &nbsp; so that no cell is left
                        // empty.
                        if (FieldStr == "") FieldStr = "&nbsp;";
                        htmlData.Append(HTML_FIELD_BEGIN_FIELD + FieldStr + HTML_FIELD_END_FIELD + "\r\n");
                    }
                    //End Row
                    htmlData.Append(HTML_FIELD_END_ROW + "\r\n");
                    //Next Row
                    rowcount++;
                }
                DR.Close();
            }
            if (htmlData != null) htmlData.Append("</TABLE>\r\n");
            endms = Environment.TickCount - startms;
            LogUtility.Log(LogLev.MoreDebug, "ValvoVexTech.DbConn:DR2HTML converted " + rowcount.ToString() + " row DataReader OK in " + endms.ToString() + "ms.");
            if (htmlData == null)
            {
                return string.Empty;
            }
            return htmlData.ToString();
        }
        
        /// <summary>
        /// Produces CSV text: a header row of column names, then one line per data row, joined by
        /// CRLF with no trailing newline. Every field, header included, is wrapped in QuoteMark and
        /// separated by Delimiter. NULL and DBNull become empty. DateTime values go through
        /// FixSlashSlashColonColon only when IgnoreDateConversion is false, the reverse of the
        /// flag's effect in DR2XML. All other values are ToString output passed through
        /// XHTMLUnclean. The reader is closed at the end.
        /// </summary>
        public static string DR2CSV(IDataReader DR, bool IgnoreDateConversion, string Delimiter, string QuoteMark, bool EscapeFormulaPrefixes)
        {
            var stopwatch = new Stopwatch();
            stopwatch.Start();

            var rows = new List<List<string>>();
            string[] FORMULA_PREFIXES = new string[] { "=", "+", "-", "@" };

            string applyQuoteMark(string Value) { return QuoteMark + Value + QuoteMark; }
            // With EscapeFormulaPrefixes, a value starting with =, +, - or @ gets a leading
            // apostrophe so spreadsheet programs show it as text instead of evaluating it.
            // Negative numbers are included: -5 becomes '-5, and with QuoteMark " the field reads
            // "'-5". Header names are not checked.
            string escapeFormulaPrefix(string value)
            {
                if (EscapeFormulaPrefixes && FORMULA_PREFIXES.Any(c => value.StartsWith(c)))
                    return "'" + value;
                return value;
            }
            string getFormattedValue(object value)
            {
                string formattedValue;

                if (!IgnoreDateConversion && value is DateTime) {
                    var dateValue = (DateTime)value;
                    formattedValue = FixSlashSlashColonColon(dateValue);
                } else {
                    formattedValue = value == null || DBNull.Value.Equals(value) ? string.Empty : XHTMLUnclean(value.ToString());
                }
                
                return escapeFormulaPrefix(formattedValue);
            }
            string getColumnValue(int i) { return getFormattedValue(DR.GetValue(i)); }
            string joinProcessedRow(List<string> row) { return string.Join(Delimiter, row.Select(applyQuoteMark)); }

            if (DR != null)
            {
                var columnCount = DR.FieldCount;
                // The header comes from GetName before any row is read, so an empty result still
                // yields a header line.
                rows.Add(Enumerable.Range(0, columnCount).Select(DR.GetName).ToList());
                while (DR.Read())
                {
                    rows.Add(Enumerable.Range(0, columnCount).Select((Func<int, string>)getColumnValue).ToList());
                }

                DR.Close();
            }

            // A null reader leaves rows empty, which yields an empty string.
            var csv = string.Join("\r\n", rows.Select(joinProcessedRow));

            stopwatch.Stop();
            LogUtility.Log(LogLev.MoreDebug, string.Format("ValvoVexTech.DbConn:DR2CSV converted {0} row DataReader in {1}ms.", rows.Count - 1, stopwatch.ElapsedMilliseconds));
            return csv;
        }

        /// <summary>
        /// Splits a column name at its first two underscores into BareName, CalcName and SizeUnit,
        /// with missing parts set to empty. Examples: "Disk" gives Disk, "", ""; "Disk_Avg" gives
        /// Disk, Avg, ""; "Disk_Avg_MB_s" gives Disk, Avg, MB_s, since everything after the second
        /// underscore is the unit.
        /// </summary>
        public void ParseFieldFlag(string FieldName, ref string BareName, ref string CalcName, ref string SizeUnit)
        {
            string TempStr = FieldName;
            int TempIndex = TempStr.IndexOf("_");
            if (TempIndex == -1)
            {
                BareName = TempStr;
                CalcName = "";
                SizeUnit = "";
            }
            else
            {
                BareName = TempStr.Substring(0, TempIndex);
                if (TempIndex < TempStr.Length - 1)
                {
                    TempStr = TempStr.Substring(TempIndex + 1);
                }
                else
                {
                    TempStr = "";
                }
                TempIndex = TempStr.IndexOf("_");
                if (TempIndex == -1)
                {
                    CalcName = TempStr;
                    SizeUnit = "";
                }
                else
                {
                    CalcName = TempStr.Substring(0, TempIndex);
                    if (TempIndex < TempStr.Length - 1)
                    {
                        SizeUnit = TempStr.Substring(TempIndex + 1);
                    }
                    else
                    {
                        SizeUnit = "";
                    }
                }
            }
        }

        /// <summary>
        /// Case-insensitive test of whether FieldFlag sits at the very end of the name or is
        /// followed by an underscore. With "_Max", "CPU_Max" and "CPU_Max_pct" match but
        /// "CPU_Maximum" does not. Only the first occurrence of the flag is compared with the end
        /// position. A flag longer than the name is never found, so it cannot match.
        /// </summary>
        private bool ContainsFieldFlag(string FieldName, string FieldFlag)
        {
            string TempStr = FieldName.ToLower();
            string FlagStr = FieldFlag.ToLower();
            int EndPos = TempStr.Length - FlagStr.Length;
            if (EndPos < 0) EndPos = TempStr.Length;
            if (TempStr.IndexOf(FlagStr) == EndPos || TempStr.IndexOf(FlagStr + "_") > -1)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// True when the name carries any one of the three flags.
        /// </summary>
        private bool ContainsMaxMinAvg(string FieldName)
        {
            return ContainsFieldFlag(FieldName, "_Max") | ContainsFieldFlag(FieldName, "_Min") | ContainsFieldFlag(FieldName, "_Avg");
        }

        /// <summary>
        /// True only when all three flags appear somewhere among the columns, not necessarily under
        /// the same bare name. A flag stops being checked once it has been found.
        /// </summary>
        private bool ContainsMaxMinAvg(IDataReader DR)
        {
            int FieldIndex;

            bool Field_Max = false;
            bool Field_Min = false;
            bool Field_Avg = false;
            string FieldName = "";
            for (FieldIndex = 0; FieldIndex <= DR.FieldCount - 1; FieldIndex++)
            {
                FieldName = DR.GetName(FieldIndex).ToString();
                if (!Field_Max)
                {
                    Field_Max = ContainsFieldFlag(FieldName, "_Max");
                }
                if (!Field_Min)
                {
                    Field_Min = ContainsFieldFlag(FieldName, "_Min");
                }
                if (!Field_Avg)
                {
                    Field_Avg = ContainsFieldFlag(FieldName, "_Avg");
                }
            }
            return Field_Max & Field_Min & Field_Avg;
        }

        /// <summary>
        /// Runs dbAction and retries on a SQL Server deadlock until MAX_QUERY_TRIES attempts have
        /// been made, pausing 100–499 ms before each retry. Trace: attempt 1 deadlocks, so
        /// onRetryAction(1, 3) runs and then the pause; attempt 2 does the same with (2, 3); a
        /// deadlock on attempt 3 is rethrown. Any other exception is rethrown at once, keeping its
        /// stack trace. dbAction can run up to three times, so it must tolerate being repeated.
        /// </summary>
        public static T ExecuteSqlActionWithRetry<T>(Func<T> dbAction, Action<int, int, Exception> onRetryAction = null)
        {
            var tryCount = 0;

            // Without a callback, each retry is logged as a generic warning that includes the
            // attempt number.
            if (onRetryAction == null) {
                onRetryAction = (attempt, maxRetries, ex) =>
                    LogUtility.Log(LogLev.Warning, $"Caught retryable error ({ex.Message}) on try {attempt} of {maxRetries}; retrying...");
            }

            while (true)
            {
                try
                {
                    tryCount++;
                    return dbAction();
                }
                catch (Exception ex)
                {
                    if (IsRetryableError(ex) && tryCount < MAX_QUERY_TRIES)
                    {
                        onRetryAction(tryCount, MAX_QUERY_TRIES, ex);
                        PauseBeforeDatabaseRetry();
                    }
                    else
                    {
                        throw;
                    }
                }
            }
        }

        /// <summary>
        /// Execute the provided SQL query and obtain data in the form of a <see cref="IDataReader"/>.
        /// </summary>
        /// <param name="query"></param>
        /// <param name="errorMessage"></param>
        /// <param name="parameters"></param>
        /// <param name="allowReadOnly"></param>
        /// <returns></returns>
        public IDataReader GetDataReader(string query, Dictionary<string, object> parameters, out string errorMessage, bool allowReadOnly = false)
        {
            if (!allowReadOnly)
            {
                return DoRead_DR(query, parameters, out errorMessage);
            }
            else
            {
                return DoRead_DR_ReadOnly(query, parameters, out errorMessage);
            }
        }
        
        public IDataReader DoRead_DR(string query, Dictionary<string, object> parameters = null)
        {
            string reasonNotUsed;
            return DoRead_DR(query, parameters, out reasonNotUsed);
        }

        /// <summary>
        /// Reads through the primary connection. commandTimeout goes to CreateCommand; 0 is the
        /// value the other overloads pass.
        /// </summary>
        public IDataReader DoRead_DR(string query, Dictionary<string, object> parameters, out string reason, int commandTimeout = 0)
        {
            return DoRead_DR(m_conn1, query, parameters, out reason, commandTimeout);
        }

        /// <summary>
        /// Reads through m_conn2, which needs a successful Connect2 first. This lets a second query
        /// run while a reader on m_conn1 is still open, since an ADO.NET connection normally serves
        /// only one open reader at a time.
        /// </summary>
        public IDataReader DoRead_DR2(string query, Dictionary<string, object> parameters = null)
        {
            string reasonNotUsed;
            return DoRead_DR(m_conn2, query, parameters, out reasonNotUsed);
        }

        public IDataReader DoRead_DR_ReadOnly(string query, Dictionary<string, object> parameters, out string errorMessage, int commandTimeout = 0)
        {
            var conn = GetReadOnlyConnection();
            return DoRead_DR(conn, query, parameters, out errorMessage, commandTimeout);
        }

        /// <summary>
        /// Returns a slightly dressed up <see cref="DbDataReader"/> object 
        /// which you must remember to call .Close() on when you are done with it.
        /// This method handles retries on deadlock.
        /// </summary>
        private IDataReader DoRead_DR(DbConnection conn, string query, Dictionary<string, object> parameters, out string reason, int commandTimeout = 0)
        {
            // Returns an open reader on success, or null with reason set. The "_ReadOnly" log tag
            // appears only when conn is the cached read-only connection.
            var readonlyString = conn != null && ReferenceEquals(conn, _connReadOnly) ? "_ReadOnly" : "";
            var methodName = "DbConn" + ".DoRead_DR" + readonlyString;
            reason = string.Empty;
            string executedSql = query;
            IDataReader resultDataReader = null;
            try
            {
                // Only ExecuteReader is retried. Once the reader is returned, errors while reading
                // rows happen in the caller, outside this wrapper. A failed attempt leaves no
                // reader behind, because ExecuteReader threw before returning one.
                resultDataReader = ExecuteSqlActionWithRetry(
                    () => {
                        Stopwatch timer = new Stopwatch();
                        timer.Start();
                        m_command = conn.CreateCommand(query, parameters, commandTimeout);
                        DbDataReader DR = m_command.ExecuteReader();
                        executedSql = m_command.CommandText;
                        timer.Stop();

                        // HasRows tells only whether any row exists, so the log shows ">0" or "0"
                        // instead of a count; counting would consume the rows the caller still
                        // needs.
                        LogUtility.Log(
                            LogLev.MoreDebug,
                            $"{methodName}: Executed query {DescribeQuery(executedSql, parameters)} OK in {timer.ElapsedMilliseconds}ms - {(DR.HasRows ? ">0" : "0")} rows.");

                        return DR;
                    },
                    (tryCount, maxRetries, ex) => {
                        LogUtility.Log(LogLev.Warning, $"{methodName}: got retryable error ({ex.Message}) on statement '{executedSql}'; retrying...");
                    });
            }
            catch (SqlException ex)
            {
                LogUtility.Log(LogLev.Error, $"{methodName}: caught SqlException with number {ex.Number} on statement '{executedSql}'");
                LogUtility.LogException(LogLev.Error, methodName, ex);
                reason = string.Format("{0}.{1} caught exception: {2}", ProviderName, "DoRead_DR", ex);
            }
            catch (Exception ex)
            {
                LogUtility.Log(LogLev.Error, methodName + ": caught exception on statement '" + executedSql + "'");
                LogUtility.LogException(LogLev.Error, methodName, ex);
                reason = string.Format("{0}.{1} caught exception: {2}", ProviderName, "DoRead_DR", ex );
            }

            return resultDataReader;
        }

        public string ReadValue(string query, Dictionary<string, object> parameters = null)
        {
            string reasonNotUsed;
            return ReadValue(query, parameters, out reasonNotUsed);
        }

        /// <summary>
        /// Returns the first column of the first row as text and closes the reader. No rows, a NULL
        /// value or a failed query give an empty string, and reason is filled on failure. The local
        /// catch covers exceptions raised while reading, after DoRead_DR has already returned.
        /// </summary>
        public string ReadValue(string query, Dictionary<string, object> parameters, out string reason)
        {
            reason = string.Empty;
            string resultStr = string.Empty;
            try
            {
                IDataReader DR = DoRead_DR(query, parameters, out reason);
                //Check for Data
                if (DR != null)
                {
                    if (DR.Read())
                    {
                        resultStr = DR.GetValue(0).ToString();
                    }
                    DR.Close();
                }
            }
            catch(Exception ex)
            {
                LogUtility.Log(LogLev.Warning, "ValvoVexTech.DbConn:ReadValue caught exception while processing query '" + query + "':" + ex.ToString());
                reason = ProviderName + ".ReadValue caught exception while processing query '" + query + "':" + ex.ToString();
            }
            return resultStr;
        }

        #endregion // WRITE

        #region EXEC

        /// <summary>
        /// Same as DoExec, with the reason passed back.
        /// </summary>
        public bool ExecuteQuery(string query, Dictionary<string, object> parameters, out string reason)
        {
            return DoExec(query, parameters, out reason);
        }

        public bool DoExec(string query, Dictionary<string, object> parameters = null)
        {
            string reasonNotUsed;
            return DoExec(query, parameters, out reasonNotUsed);
        }

        /// <summary>
        /// Does not return any data, but returns true if the exed query succeeds. Handles retries.
        /// </summary>
        public bool DoExec(string query, Dictionary<string, object> parameters, out string reason)
        {
            // Always runs on m_conn1 and stores the ExecuteNonQuery count in m_affectedRows before
            // logging. Returns true on success, or false with reason filled when the statement
            // still fails after the deadlock retries.
            reason = string.Empty;
            string executedSql = query;
            
            try
            {
                return ExecuteSqlActionWithRetry(
                    () => {
                        Stopwatch timer = new Stopwatch();
                        timer.Start();
                        m_command = m_conn1.CreateCommand(query, parameters, 0);
                        m_affectedRows = m_command.ExecuteNonQuery();
                        executedSql = m_command.CommandText;
                        timer.Stop();

                        LogUtility.Log(
                            LogLev.MoreDebug,
                            $"ValvoVexTech.DbConn:DoExec: Executed query {DescribeQuery(executedSql, parameters)} OK in {timer.ElapsedMilliseconds}ms - {m_affectedRows} rows affected.");

                        return true;
                    },
                    (tryCount, maxRetries, ex) => {
                        LogUtility.Log(LogLev.Warning, $"ValvoVexTech.DbConn:DoExec got retryable error ({ex.Message}) on statement '{executedSql}'; retrying...");
                    });
            }
            catch (SqlException ex)
            {
                LogUtility.Log(LogLev.Error, String.Format("ValvoVexTech.DbConn:DoExec caught SqlException with number {0} on statement '{1}'", ex.Number, executedSql));
                LogUtility.LogException(LogLev.Error, "ValvoVexTech.DbConn:DoExec", ex);
                reason = string.Format("{0}.DoExec caught exception: {1}", ProviderName, ex);
            }
            catch (Exception ex)
            {
                LogUtility.Log(LogLev.Error, "ValvoVexTech.DbConn:DoExec caught exception on statement '" + executedSql + "'");
                LogUtility.LogException(LogLev.Error, "ValvoVexTech.DbConn:DoExec", ex);
                reason = string.Format("{0}.DoExec caught exception: {1}", ProviderName, ex );
            }

            return false;
        }

        /// <summary>
        /// Formats a query for the log as "'SQL' with parameters: a=1; b=x", or as the quoted SQL
        /// alone when there are no parameters. Parameter values are written through their ToString
        /// output, as they are.
        /// </summary>
        private static string DescribeQuery(string query, Dictionary<string, object> parameters)
        {
            var description = "'" + query + "'";
            if (parameters != null && parameters.Count > 0) {
                description += " with parameters: " + string.Join("; ", parameters.Select(kvp => $"{kvp.Key}={kvp.Value}"));
            }
            return description;
        }

        #endregion // EXEC

        /// <summary>
        /// Decrypts a value carrying one of two field prefixes. The ANSI prefix is tested first,
        /// then the UTF-8 one, and the text after the matched prefix is decrypted with
        /// m_DBEncryptionKey in that prefix's encoding. A value with neither prefix is returned
        /// unchanged.
        /// </summary>
        private string UnencryptValueIfNeeded(string val)
        {
            var encoding = default(Encoding);
            var prefix = string.Empty;

            if (val.StartsWith(SIL_DB_CRYPT_FIELD_PREFIX)) {
                (encoding, prefix) = (Constants.AnsiEncoding, SIL_DB_CRYPT_FIELD_PREFIX);
            } else if (val.StartsWith(SIL_DB_CRYPT_FIELD_PREFIX_UTF)) {
                (encoding, prefix) = (Constants.Utf8Encoding, SIL_DB_CRYPT_FIELD_PREFIX_UTF);
            }

            var shouldUnencrypt = encoding != null;
            if (shouldUnencrypt) {
                return Encryption.DecryptString(val.Substring(prefix.Length), m_DBEncryptionKey, encoding);
            }

            return val;
        }

        /// <summary>
        /// Formats the date through ParseDateTimeMacro with a fixed pattern. If that throws, it
        /// falls back to DateTime.ToString() in the current culture.
        /// </summary>
        private static string FixSlashSlashColonColon(DateTime TryDate)
        {
            try
            {
                return ParseDateTimeMacro("[yyyy]-[mm]-[dd] [hh]:[tt]:[ss]", TryDate);
            }
            catch (Exception)
            {
                return TryDate.ToString();
            }
        }

    #region VALIDATORS

        public static bool IsValidSELECTQuery(string TryQuery)
        {
            string NotUsedReason = "";
            return IsValidSELECTQuery(TryQuery, ref NotUsedReason);
        }

        /// <summary>
        /// Checks a query in stages, each running only while Reason is still empty, so Reason ends
        /// up holding the first failure. The text is first passed through SafeQuoteString_Make, and
        /// an empty result is reported as an unclosed literal. Characters, comments, semicolons,
        /// the leading select and a keyword list are then checked on the lowercased, trimmed text.
        /// Returns true only when Reason stays empty.
        /// </summary>
        public static bool IsValidSELECTQuery(string TryQuery, ref string Reason)
        {
            Hashtable SafeQuoteTable = new Hashtable();
            int SafeQuoteIndex = 0;
            int i = 0;
            Reason = "";
            string SafeStr = SafeQuoteString_Make(TryQuery, ref SafeQuoteTable, ref SafeQuoteIndex).ToLower().Trim();
            //Check for Errors
            if (SafeStr == "")
            {
                Reason = "Found an improperly closed string literal.";
            }
            //Check for Invalid Characters
            if (Reason == "")
            {
                // Whitelist applied after lowercasing: letters, digits, space and the listed
                // punctuation. Quotes, backticks, brackets, %, @, tabs and line breaks are absent,
                // so a query spread over several lines fails here.
                var ValidChars = "!&()-_=+*/|;,.<>1234567890abcdefghijklmnopqrstuvwxyz ";
                for (i = 0; i < SafeStr.Length; i++)
                {
                    if (ValidChars.IndexOf(SafeStr.Substring(i, 1)) < 0)
                    {
                        Reason = "Invalid character(s) in query.";
                        // Moving i past the end stops the scan at the first bad character.
                        i = SafeStr.Length + 1;
                    }
                }
            }
            //Check for Comments
            if (Reason == "")
            {
                if (SafeStr.IndexOf("--") >= 0 || SafeStr.IndexOf("/*") >= 0)
                {
                    Reason = "Found illegal comment sequence.";
                }
            }
            //Check For Semi-Col
            if (Reason == "" && (SafeStr.IndexOf(";") >= 0 && SafeStr.IndexOf(";") != SafeStr.Length - 1))
            {
                // Only one semicolon passes, and only as the very last character, because the
                // first semicolon found must sit at the final index. Example: "select a from b;"
                // passes, while "select a; select b;" fails.
                Reason = "Possible double-query: found semi-colon in wrong place.";
            }
            //Check for Harmfull Keywords
            if (Reason == "")
            {
                // Requires more than 14 characters and a leading "select ", so "select a from b"
                // (15 characters) is the shortest form that reaches the keyword check.
                if (SafeStr.Length > 14)
                {
                    if (SafeStr.StartsWith("select "))
                    {
                        // Spaces are added at both ends. The select test runs on Substring(5),
                        // which starts inside the leading word ("ct …"), so that word is skipped
                        // while any later select, such as a subquery, is caught. The \b word
                        // boundaries keep names like "offset" or "update_time" from matching "set"
                        // or "update".
                        SafeStr = " " + SafeStr + " ";
                        if (Regex.IsMatch(SafeStr, "\\badd\\b") || Regex.IsMatch(SafeStr, "\\balter\\b") || Regex.IsMatch(SafeStr, "\\bcall\\b") || Regex.IsMatch(SafeStr, "\\bchange\\b") || Regex.IsMatch(SafeStr, "\\bcreate\\b") || Regex.IsMatch(SafeStr, "\\bdeclare\\b") || Regex.IsMatch(SafeStr, "\\bdelete\\b") || Regex.IsMatch(SafeStr, "\\bdisable\\b") || Regex.IsMatch(SafeStr, "\\bdiscard\\b") || Regex.IsMatch(SafeStr, "\\bdo\\b") || Regex.IsMatch(SafeStr, "\\bdrop\\b") || Regex.IsMatch(SafeStr, "\\benable\\b") || Regex.IsMatch(SafeStr, "\\bimport\\b") || Regex.IsMatch(SafeStr, "\\binsert\\b") || Regex.IsMatch(SafeStr, "\\bload data\\b") || Regex.IsMatch(SafeStr, "\\bmodify\\b") || Regex.IsMatch(SafeStr, "\\brename\\b") || Regex.IsMatch(SafeStr.Substring(5), "\\bselect\\b") || Regex.IsMatch(SafeStr, "\\bset\\b") || Regex.IsMatch(SafeStr, "\\bupdate\\b") || Regex.IsMatch(SafeStr, "\\binto\\b") || Regex.IsMatch(SafeStr, "\\bunion\\b"))
                        {
                            Reason = "Report contains restricted key words not allowed by ValvoVex Transfer.";
                        }
                    }
                    else
                    {
                        Reason = "Query did not begin with word 'select'.";
                    }
                }
                else
                {
                    Reason = "Query appears to be too short for a select query.";
                }
            }
            //Done
            if (Reason == "")
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Passes an empty Reason, which the main overload requires.
        /// </summary>
        public static string AreValidSELECTComponents(string Fields, string Tables, string Criteria,
            string Grouping, string Order, string Limit, int OrgID)
        {
            string NotUsedReason = "";
            return AreValidSELECTComponents(Fields, Tables, Criteria, Grouping, Order, Limit, OrgID, ref NotUsedReason);
        }

        /// <summary>
        /// Passes OrgID -1, which turns the organisation filter off.
        /// </summary>
        public static string AreValidSELECTComponents(string Fields, string Tables, string Criteria,
            string Grouping, string Order, string Limit, ref string Reason)
        {
            return AreValidSELECTComponents(Fields, Tables, Criteria, Grouping, Order, Limit, -1, ref Reason);
        }

        /// <summary>
        /// Validates the pieces of a SELECT, adds organisation filters, assembles the statement and
        /// runs IsValidSELECTQuery on it. Returns the SQL, or an empty string with Reason set.
        /// Reason must be empty on entry; any other value skips every step and returns an empty
        /// string. Fields and Criteria are checked only through that final IsValidSELECTQuery pass.
        /// </summary>
        public static string AreValidSELECTComponents(string Fields, string Tables, string Criteria,
            string Grouping, string Order, string Limit, int OrgID, ref string Reason)
        {
            int i = 0;
            char FirstGlyph = Convert.ToChar("?");
            Hashtable TableTable = new Hashtable();
            string AppendCriteria = "";
            if (Reason == "")
            {
                //Check Table Clause
                string TableClause = Tables.Trim();
                // Keywords are lowercased first so that the "left join", " as " and " on "
                // searches below match regardless of case. The original Tables text, not this
                // copy, goes into the final SQL.
                TableClause = Regex.Replace(TableClause, " ON ", " on ", RegexOptions.IgnoreCase);
                TableClause = Regex.Replace(TableClause, " AS ", " as ", RegexOptions.IgnoreCase);
                TableClause = Regex.Replace(TableClause, " LEFT JOIN ", " left join ", RegexOptions.IgnoreCase);
                // Commas and LEFT JOIN are both turned into the '?' separator and then split on.
                // Other join forms, such as JOIN or INNER JOIN, are not separators and stay inside
                // one entry, which is then judged by the rules below.
                TableClause = TableClause.Replace("left join", FirstGlyph.ToString());
                TableClause = TableClause.Replace(",", FirstGlyph.ToString());
                string[] TableList = TableClause.Split(FirstGlyph);
                i = 0;
                for (i = 0; i <= TableList.GetUpperBound(0); i++)
                {
                    // The ON condition is cut off, leaving only "table" or "table as alias". A dot
                    // in what remains is read as a database-qualified name and rejected.
                    if (TableList[i].IndexOf(" on ") > -1)
                    {
                        TableList[i] = TableList[i].Substring(0, TableList[i].IndexOf(" on ")).Trim();
                    }
                    else
                    {
                        TableList[i] = TableList[i].Trim();
                    }
                    if (TableList[i].IndexOf(".") > -1)
                    {
                        Reason = "TABLES clause attempts to access multiple databases.";
                    }
                    int TempIndex = TableList[i].IndexOf(" as ");
                    // The accepted forms are "table as alias" with text after " as ", or a single
                    // word; an alias without AS, such as "users u", fails. Hashtable.Add throws
                    // ArgumentException when the same entry text appears twice, as in "users,
                    // users".
                    if (TempIndex > -1 && TableList[i].Length > TempIndex + 4)
                    {
                        TableTable.Add(TableList[i], TableList[i]);
                    }
                    else if (TableList[i].IndexOf(" ") == -1)
                    {
                        TableTable.Add(TableList[i], TableList[i]);
                    }
                    else
                    {
                        Reason = "Could not parse TABLES clause.";
                    }
                }
            }
            //Additional Criteria For Org Isolation if OrgID is given and not -1
            if (Reason == "" && OrgID > -1)
            {
                // For OrgID 0 or above, each listed table gets a filter limiting it to that
                // organisation's rows or to rows with no organisation. Example: Tables "users as
                // u, folders" with OrgID 7 add "(u.InstID='7' OR u.InstID IS NULL)" and
                // "(folders.InstID='7' OR folders.InstID IS NULL)", joined through DelimitAppend
                // with " AND ". Hashtable key order is unspecified, so the filters may appear in
                // any order.
                string TableItem = "";
                string Alias = "";
                List<string> Restricted_Org_Sensitive_Tables = new List<string>(new string[]{"activesessions", "allowedhostsinheader",
                                  "authsources", "certinfo", "customnotify", "delayednotifications", "displayprofiles",
                                  "dlprulesets", "expirationpolicies", "favoritefilters", "fedidps", "files", "folderfile",
                                  "foldernotifstamps", "folderperminfo", "folderperms", "folders", "folderuser", "groupnotify",
                                  "groups", "groupuser", "guestfileaccess", "hostpermits", "log", "msgposts", "newfiles",
                                  "pendingrequests", "reports", "sessionvars", "userhostpermits", "users", "usersecurityquestions",
                                  "userunregaddrbook", "useruser"});
                // institutions is filtered on its own ID column instead of InstID.
                List<string> Restricted_Table_One = new List<string>(new string[]{"institutions"});
                List<string> Restricted_Table_Two = new List<string>(new string[]{"sessionvars"});
                foreach (string TablePairKey in TableTable.Keys)
                {
                    if (TablePairKey.IndexOf(" as ") >= 0)
                    {
                        TableItem = TablePairKey.Substring(0, TablePairKey.IndexOf(" as "));
                        Alias = TablePairKey.Substring(TablePairKey.IndexOf(" as ") + 4);
                    }
                    else
                    {
                        TableItem = TablePairKey.ToString();
                        Alias = TableItem;
                    }
                    if (Restricted_Table_Two.Contains(TableItem.ToLower())) //First!
                    {
                        // Any reference to sessionvars rejects the whole request and ends the
                        // loop, even though the same table also appears in the org-sensitive list.
                        Reason = "Invalid TABLES clause - not allowed to query sessionvars table";
                        break;
                    }
                    if (Restricted_Org_Sensitive_Tables.Contains(TableItem.ToLower()))
                    {
                        //Restrict to the given Org ID or Null Values
                        AppendCriteria = DelimitAppend(AppendCriteria, "(" + Alias + ".InstID='" + OrgID.ToString() + "' OR " + Alias + ".InstID IS NULL)", " AND ");
                    }
                    if (Restricted_Table_One.Contains(TableItem.ToLower()))
                    {
                        //Restrict to the given Org ID or Null Values
                        AppendCriteria = DelimitAppend(AppendCriteria, "(" + Alias + ".ID='" + OrgID.ToString() + "' OR " + Alias + ".ID IS NULL)", " AND ");
                    }
                }
            }
            //Check Grouping
            if (Reason == "")
            {
                // Grouping and Order use the same whitelist after lowercasing: letters, digits,
                // dot, comma, underscore and space. ASC and DESC therefore pass, but functions and
                // parentheses do not.
                string GroupingClause = Grouping.Trim().ToLower();
                var validGroupingCharacters = "abcdefghijklmnopqrstuvwxyz1234567890.,_ ";
                for (i = 0; i < GroupingClause.Length; i++)
                {
                    if (validGroupingCharacters.IndexOf(GroupingClause.Substring(i, 1)) == -1)
                    {
                        Reason = "Invalid GROUPING clause - may only contain field names and commas.";
                        i = GroupingClause.Length + 1;
                    }
                }
            }
            //Check Order
            if (Reason == "")
            {
                string OrderClause = Order.Trim().ToLower();
                var validOrderCharacters = "abcdefghijklmnopqrstuvwxyz1234567890.,_ ";
                for (i = 0; i < OrderClause.Length; i++)
                {
                    if (validOrderCharacters.IndexOf(OrderClause.Substring(i, 1)) == -1)
                    {
                        Reason = "Invalid ORDER clause - may only contain field names, ASC, DESC or commas.";
                        i = OrderClause.Length + 1;
                    }
                }
            }
            //Check Limit
            if (Reason == "")
            {
                // Only digits, commas and spaces pass, as in "10" or "20, 10".
                string LimitClause = Limit.Trim();
                string ValidLimitChars = "1234567890, ";
                for (i = 0; i < LimitClause.Length; i++)
                {
                    if (ValidLimitChars.IndexOf(LimitClause.Substring(i, 1)) == -1)
                    {
                        Reason = "Invalid LIMIT clause - may only contain numbers or commas.";
                        i = LimitClause.Length + 1;
                    }
                }
            }
            //Final String
            if (Reason == "")
            {
                string SQLStr = "SELECT " + Fields + " FROM " + Tables;
                if (AppendCriteria.Length > 0)
                {
                    if (Criteria.Length > 0)
                    {
                        // The caller's criteria are wrapped in parentheses before AND, so an OR
                        // inside them stays grouped and cannot get past the appended organisation
                        // filter through operator precedence. Example: "a=1 OR b=2" becomes "( a=1
                        // OR b=2 ) AND (…InstID…)".
                        Criteria = "( " + Criteria + " ) AND " + AppendCriteria;
                    }
                    else
                    {
                        Criteria = AppendCriteria;
                    }
                }
                if (Criteria.Length > 0)
                {
                    SQLStr = SQLStr + " WHERE " + Criteria + " ";
                }
                if (Grouping.Length > 0)
                {
                    SQLStr = SQLStr + " GROUP BY " + Grouping + " ";
                }
                if (Order.Length > 0)
                {
                    SQLStr = SQLStr + " ORDER BY " + Order + " ";
                }
                if (Limit.Length > 0)
                {
                    SQLStr = SQLStr + " LIMIT " + Limit + " ";
                }
                SQLStr = SQLStr + ";";
                // The assembled statement must also pass IsValidSELECTQuery, which then supplies
                // Reason on failure. Because the statement already ends with the added ";", any
                // semicolon inside the pieces fails the placement rule.
                if (IsValidSELECTQuery(SQLStr, ref Reason) == true)
                {
                    return SQLStr;
                }
                else
                {
                    return "";
                }
            }
            else
            {
                return "";
            }
        }
        #endregion // VALIDATORS

        #region DATA RECORDSET ABSTRACTION

        /// <summary>
        /// Execute the provided SQL query and obtain data in the form of a <see cref="IRecordset"/>.
        /// </summary>
        /// <param name="query"></param>
        /// <param name="errorMessage"></param>
        /// <param name="parameters"></param>
        /// <param name="needEarlyRecordCount">If this is false, it means the SQLCommand will be executed in a DataReader object.
        /// If this is true, it means the SQLCommand will be executed in a DataSet object.
        /// DataReaders cannot provide a count of the records until after they've been executed,
        /// so if you need a record count, then you'll need to get it via DataSet.</param>
        /// <param name="allowReadOnly"></param>
        /// <returns></returns>
        public IRecordset GetRecordset(string query, Dictionary<string, object> parameters, bool needEarlyRecordCount, out string errorMessage, bool allowReadOnly = false)
        {
            // When needEarlyRecordCount is false, results stream through an open reader; when
            // true, the whole result is buffered in a DataSet first. Both paths honour
            // allowReadOnly.
            if (!needEarlyRecordCount)
            {
                return GetDataReaderRecordSet(query, parameters, out errorMessage, allowReadOnly);
            }
            else
            {
                return GetDataSetRecordSet(query, parameters, out errorMessage, allowReadOnly);
            }
        }

        private IRecordset GetDataSetRecordSet(string query, Dictionary<string, object> parameters, out string errorMessage, bool allowReadOnly)
        {
            DataSet DS = GetDataSet(query, parameters, out errorMessage, allowReadOnly);
            // On failure DS is null and is handed to DataSetRecordSet as it is; errorMessage tells
            // the caller what went wrong.
            return new DataSetRecordSet(query, DS);
        }
        private IRecordset GetDataReaderRecordSet(string query, Dictionary<string, object> parameters, out string errorMessage, bool allowReadOnly)
        {
            IDataReader DR = GetDataReader(query, parameters, out errorMessage, allowReadOnly);
            // The reader stays open inside the DataReaderRecordSet, and a null reader from a
            // failed query is passed on in the same way.
            return new DataReaderRecordSet(query, DR, true);
        }

        #endregion // DATA RECORDSET ABSTRACTION

        #region IDISPOSABLE

        /// <summary>
        /// Calls Disconnect, which closes all three connections and logs a failure instead of
        /// throwing; its bool result is discarded.
        /// </summary>
        public void Dispose()
        {
            Disconnect();
        }

        #endregion // IDISPOSABLE
    }
}
