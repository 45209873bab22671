/*
 * Stores and reads per-node transfer status in the xferstatus table as JSON arrays. Each web farm
 * node keeps one 'live' row that is overwritten on every update. It also keeps 'hist' rows that
 * are inserted, updated by id and deleted once stale. Local nodes read the rows of every other
 * node and deserialize their JSON into DTO lists. All database access goes through a pool of
 * DatabaseConnection objects in a ConcurrentStack: each query acquires one by flag and releases it
 * afterwards.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using ValvoVex.DMZ.XferStatusServer.Contracts;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Crosscutting.Contracts;

namespace ValvoVex.DMZ.XferStatusServer
{
    public class XferStatusDao : IXferStatusDao
    {
        private const string LOG_TABLE_NAME = "log";
        private const string USERS_TABLE_NAME = "users";
        private const string XFER_STATUS_TABLE_NAME = "xferstatus";
        private const string XFER_STATUS_TYPE_LIVE = "live";
        private const string XFER_STATUS_TYPE_HIST = "hist";

        private const int XFER_STATUS_TIMESTAMP_RECENTLY_UPDATED_SECS = 60;
        /// <summary>
        /// 70 minutes. DeleteOldHistRecords removes hist rows whose timestamp is older than this.
        /// </summary>
        private const int XFER_STATUS_HIST_DATA_DELETE_MINS = 60 + 10;
        /// <summary>
        /// DoInsertQuery counts as successful only when DbWrap returns this value.
        /// </summary>
        private const int OK = 40;

        private readonly IApplicationLogger _logger;
        /// <summary>
        /// The same converter instance is used to write and to read the xfers JSON, so both sides
        /// treat it the same way.
        /// </summary>
        private readonly JSONEscapeQuoteConverter _jsonEscapeQuoteConverter;

        /// <summary>
        /// Connections are only pushed, never popped, so the pool grows to the peak number of
        /// queries running at once.
        /// </summary>
        private ConcurrentStack<DatabaseConnection> _poolDbConns = new ConcurrentStack<DatabaseConnection>();

        public XferStatusDao(IApplicationLogger logger)
        {
            _logger = logger;
            _jsonEscapeQuoteConverter = new JSONEscapeQuoteConverter();
        }

        #region IXferStatusDao implementation (WebFarm nodes)

        /// <summary>
        /// Idempotent: if this node's live or hist row already exists, nothing is inserted. Because
        /// of the &amp;&amp;, the hist insert is skipped when the live insert fails.
        /// </summary>
        public bool InitWebFarmState(int node)
        {
            // create an 'empty' live and hist status record for this node (if they do not already exist).
            // "insert where not exists" is problematic with MySQL, hence the INSERT ... SELECT ... WHERE NOT EXISTS form
            string liveStatusSql = $"INSERT INTO {XFER_STATUS_TABLE_NAME} (node, timestamp, xfers, type) SELECT {node}, CURRENT_TIMESTAMP, null, '{XFER_STATUS_TYPE_LIVE}'";
            liveStatusSql += $"\r\nWHERE NOT EXISTS (SELECT 1 FROM {XFER_STATUS_TABLE_NAME} WHERE type='{XFER_STATUS_TYPE_LIVE}' AND node={node})";

            string histStatusSql = $"INSERT INTO {XFER_STATUS_TABLE_NAME} (node, timestamp, xfers, type) SELECT {node}, CURRENT_TIMESTAMP, null, '{XFER_STATUS_TYPE_HIST}'";
            histStatusSql += $"\r\nWHERE NOT EXISTS (SELECT 1 FROM {XFER_STATUS_TABLE_NAME} WHERE type='{XFER_STATUS_TYPE_HIST}' AND node={node})";

            return DoUpdateQuery(liveStatusSql) && DoUpdateQuery(histStatusSql);
        }

        /// <summary>
        /// The live row is matched by node and the hist row by id. The hist update is skipped if
        /// the live update fails.
        /// </summary>
        public bool UpdateWebFarmState(int node, long histRecordId, ICollection<XferStatusDto> liveXferStatusData, ICollection<XferStatusDto> historicalXferStatusData)
        {
            string liveStatusSql = $"UPDATE {XFER_STATUS_TABLE_NAME} SET xfers='{CreateXferStatusJson(liveXferStatusData)}', timestamp=CURRENT_TIMESTAMP WHERE type='{XFER_STATUS_TYPE_LIVE}' AND node={node}";

            /* update the current hist record with the refreshed historical data */

            return DoUpdateQuery(liveStatusSql) && UpdateHistRecord(histRecordId, historicalXferStatusData);
        }

        public bool UpdateHistRecord(long histRecordId, ICollection<XferStatusDto> historicalXferStatusData)
        {
            // Both the id and type='hist' must match, so an id of 0 from a failed insert matches
            // no row.
            string histStatusSql = $"UPDATE {XFER_STATUS_TABLE_NAME} SET xfers='{CreateXferStatusJson(historicalXferStatusData)}', timestamp=CURRENT_TIMESTAMP WHERE id = {histRecordId} AND type='{XFER_STATUS_TYPE_HIST}'";

            return DoUpdateQuery(histStatusSql);
        }

        /// <summary>
        /// Returns 0 when the insert fails. Otherwise the new id is read back as the highest hist
        /// id for this node.
        /// </summary>
        public long InsertNewHistRecord(int node)
        {
            long recordId = 0;

            var insertColumns = new SILDictionary<string, string>(string.Empty)
            {
                { "node", node.ToString() },
                { "type", XFER_STATUS_TYPE_HIST }
            };

            // CURRENT_TIMESTAMP goes in the separate dictionary passed as tableNoQuotes, not with
            // the quoted column values.
            var insertColumnsNoQuotes = new SILDictionary<string, string>(string.Empty)
            {
                { "timestamp", "CURRENT_TIMESTAMP" }
            };

            if (DoInsertQuery(XFER_STATUS_TABLE_NAME, insertColumns, insertColumnsNoQuotes))
            {
                // get the record id for our newly inserted record
                recordId = GetCurrentHistRecordId(node);
            }

            return recordId;
        }

        /// <summary>
        /// recordId stays 0 if the recordset is empty. The connection is released afterwards so
        /// later queries can reuse it.
        /// </summary>
        public long GetCurrentHistRecordId(int node)
        {
            DatabaseConnection conn = GetDatabaseConnection();
            long recordId = 0;
            var intoSQL = new SQLBasicBuilder(conn.DbWrap, XFER_STATUS_TABLE_NAME, true);
            intoSQL.AddComputedColumnToSelect("MAX(id)", "id")
                .AddAndToWhere($"node={node}")
                .AddAndToWhere("type='hist'");

            using (var rs = intoSQL.SelectQuery())
            {
                if (!rs.EOF)
                {
                    recordId = Convert.ToInt64(rs["id"].Value);
                }
            }

            conn.Release();

            return recordId;
        }

        public bool DeleteOldHistRecords(int node)
        {
            // UpdateHistRecord refreshes the timestamp, so only hist rows untouched for 70 minutes
            // are removed. A row updated 71 minutes ago is deleted; one updated 69 minutes ago is
            // kept.
            string query = $"DELETE FROM {XFER_STATUS_TABLE_NAME} WHERE timestamp < TIMESTAMPADD(MINUTE, -{XFER_STATUS_HIST_DATA_DELETE_MINS}, CURRENT_TIMESTAMP) AND type='{XFER_STATUS_TYPE_HIST}' AND node={node}";

            return DoUpdateQuery(query);
        }

        private string CreateXferStatusJson(ICollection<XferStatusDto> xferStatusData)
        {
            return JsonConvert.SerializeObject(xferStatusData, _jsonEscapeQuoteConverter);
        }

        #endregion

        #region IXferStatusDao implementation (local nodes)

        /// <summary>
        /// Excludes the caller's own node, so the result holds only the other nodes' live
        /// transfers.
        /// </summary>
        public IList<XferStatusDto> GetWebFarmLiveXfers(int localNodeId)
        {
            return GetWebFarmXfers(localNodeId, XFER_STATUS_TYPE_LIVE);
        }

        public IList<XferStatusDto> GetWebFarmHistXfers(int localNodeId, DateTime? startDate)
        {
            return GetWebFarmXfers(localNodeId, XFER_STATUS_TYPE_HIST, startDate);
        }

        /// <summary>
        /// Concatenates the JSON arrays from every matching row into one list.
        /// </summary>
        public IList<XferStatusDto> GetWebFarmXfers(int localNodeId, string type, DateTime? startDate = null)
        {
            var results = new List<XferStatusDto>();

            try
            {
                DatabaseConnection conn = GetDatabaseConnection();
                var intoSQL = new SQLBasicBuilder(conn.DbWrap, XFER_STATUS_TABLE_NAME, true);
                intoSQL.AddColumnToSelect(XFER_STATUS_TABLE_NAME, "xfers")
                    .AddAndToWhere($"node != {localNodeId}")
                        .AddAndToWhere("type='" + type + "'");

                using (var rs = intoSQL.SelectQuery())
                {
                    while (!rs.EOF)
                    {
                        string json_xfers = Convert.ToString(rs["xfers"].Value);
                        // Rows whose xfers column converts to an empty string are skipped without
                        // parsing.
                        if (json_xfers.Length > 0)
                        {
                            try
                            {
                                var xferEntries = JsonConvert.DeserializeObject<List<XferStatusDto>>(
                                    json_xfers, _jsonEscapeQuoteConverter);

                                results.AddRange(xferEntries);
                            }
                            catch (Exception e)
                            {
                                // Bad JSON in one node's row is logged and skipped, and the
                                // remaining rows are still read.
                                _logger.Error("GetWebFarmXfers: DeserializeObject exception: " + e.Message);
                                _logger.Exception("GetWebFarmXfers", e);
                            }
                        }

                        rs.MoveNext();
                    }
                }

                conn.Release();
            }
            catch (Exception e)
            {
                // On a query failure the results gathered so far are returned, which is an empty
                // list if nothing was read.
                _logger.Exception("GetWebFarmXfers", e);
            }

            return results;
        }

        #endregion

        #region private class DatabaseConnection

        /// <summary>
        /// Wraps a SILDBWrap built on its own SILGlobals and opens the connection when constructed.
        /// The InUse flag marks whether the pool has handed it out.
        /// </summary>
        private class DatabaseConnection : IDisposable
        {
            private readonly IApplicationLogger _logger;
            private bool _disposed;

            private bool InUse { get; set; }

            public SILDBWrap DbWrap { get; }

            public DatabaseConnection(IApplicationLogger logger)
            {
                _logger = logger;
                var globals = new SILGlobals { objDebug = new SILDebug(logger, new DefaultConfigurationProvider()) };

                DbWrap = new SILDBWrap(globals);
                if (DbWrap.Connection == null || !DbWrap.Connection.IsOpen)
                {
                    DbWrap.OpenConn(true);
                    _logger.Debug("Opened connection to db..");
                }
            }

            /// <summary>
            /// The lock makes the check-and-set atomic, so two threads scanning the pool cannot
            /// both acquire the same connection.
            /// </summary>
            public bool Acquire()
            {
                var acquired = false;
                lock (this)
                {
                    if (!InUse)
                    {
                        InUse = true;
                        acquired = true;
                    }
                }

                return acquired;
            }

            /// <summary>
            /// Clears the flag so the next GetDatabaseConnection scan can hand this connection out
            /// again.
            /// </summary>
            public void Release()
            {
                InUse = false;
            }

            private void CloseConnection()
            {
                if (DbWrap != null && DbWrap.Connection != null && DbWrap.Connection.IsOpen)
                {
                    DbWrap.CloseConn();
                    _logger.Debug("Closed connection to db..");
                }
            }

            public void Dispose()
            {
                Dispose(true);
                GC.SuppressFinalize(this);
            }

            /// <summary>
            /// The finalizer path passes false and skips CloseConnection. The _disposed flag makes
            /// repeated calls do nothing.
            /// </summary>
            protected virtual void Dispose(bool disposing)
            {
                if (_disposed)
                {
                    return;
                }

                if (disposing)
                {
                    CloseConnection();
                }

                _disposed = true;
            }

            ~DatabaseConnection()
            {
                Dispose(false);
            }
        }

        #endregion

        /// <summary>
        /// On failure the full SQL text is logged with the error.
        /// </summary>
        private bool DoUpdateQuery(string sqlQuery)
        {
            DatabaseConnection conn = GetDatabaseConnection();
            bool rc = conn.DbWrap.DoUpdateQuery(sqlQuery);
            conn.Release();

            if (!rc)
            {
                _logger.Error("DoUpdateQuery: call to DoUpdateQuery() failed.  Query=" + sqlQuery);
            }

            return rc;
        }

        private bool DoInsertQuery(string tableName, SILDictionary<string, string> table, SILDictionary<string, string> tableNoQuotes)
        {
            DatabaseConnection conn = GetDatabaseConnection();
            // Success means DbWrap's return value equals OK.
            bool rc = (conn.DbWrap.DoInsertQuery(ref tableName, ref table, ref tableNoQuotes) == OK);
            conn.Release();

            if (!rc)
            {
                _logger.Error("DoInsertQuery: call to DoInsertQuery() failed.  TableName=" + tableName);
            }

            return rc;
        }

        /// <summary>
        /// Walks the stack and reuses the first connection whose Acquire succeeds. If every pooled
        /// connection is in use, it creates a new one. The new connection is acquired before it is
        /// pushed, so no other thread can take it first. For example, with two busy connections, a
        /// third is created and the pool count becomes 3.
        /// </summary>
        private DatabaseConnection GetDatabaseConnection()
        {
            DatabaseConnection dbconn = null;

            var enumerator = _poolDbConns.GetEnumerator();
            while (enumerator.MoveNext())
            {
                DatabaseConnection pooled = enumerator.Current;
                if (pooled.Acquire())
                {
                    dbconn = pooled;
                    _logger.Debug("Reused database connection");
                    break;
                }

            }

            if (dbconn == null)
            {
                dbconn = new DatabaseConnection(_logger);
                dbconn.Acquire();
                _poolDbConns.Push(dbconn);
                _logger.Debug($"Now {_poolDbConns.Count} DB connections in pool");
            }

            return dbconn;
        }
    }
}
