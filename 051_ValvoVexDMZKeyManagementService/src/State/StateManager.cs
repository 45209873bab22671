/*
 * Keeps the key rotation state of each organization in memory, keyed by org id, and persists the
 * entries owned by this webfarm node as a Base64-encoded BSON value in a database table. Each
 * mutating method takes the lock, copies the org's current container, changes the copy, puts it
 * back through SetState and triggers a write. After a write, further writes are held back until
 * the timer callback runs; changes made in between are flushed by TimerAction or by Shutdown.
 * Initialize loads every stored row, and GetState re-reads rows that other nodes wrote since the
 * newest timestamp seen, but only inside a webfarm. Call Initialize before use and Shutdown last,
 * since Shutdown disposes the connection that the prebuilt queries and every refresh use.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.Data;
using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;
using ValvoVex.DMZ.KeyManagementService.Estimation;
using ValvoVex.DMZ.KeyManagementService.Rotation;
using Newtonsoft.Json;
using Newtonsoft.Json.Bson;

namespace ValvoVex.DMZ.KeyManagementService.State
{
    public class StateManager : IStateManager
    {
        /// <summary>
        /// Guards _stateContainer and the store flags. StoreState takes this lock again while
        /// mutators already hold it, which works because C# locks are reentrant for the owning
        /// thread.
        /// </summary>
        private readonly object _lock = new object();

        /// <summary>
        /// Interval handed to the store timer: after each database write, further writes wait until
        /// the timer callback has run.
        /// </summary>
        private const int UpdateWaitTimeSeconds = 5;

        private const SqlTable StateStoreTable = SqlTable.wfKeyMgmtState;
        private const string StateStoreColumn = "State";
        /// <summary>
        /// Identifies which webfarm node owns a row; the update query matches on it and later
        /// refreshes exclude this node's value.
        /// </summary>
        private const string StateNodeColumn = "ResilNode";
        private const string StateTimestampColumn = "Timestamp";

        private readonly ILogger _logger;
        private readonly WebfarmSettings _webfarmSettings;
        private readonly IDateTimeProvider _dateTimeProvider;

        private readonly IDataConnection _dataConnection;

        /// <summary>
        /// Holds entries for orgs owned by this node and entries read from other nodes' rows; each
        /// container's NodeId records its owner, which ExtractNodeState and RefreshState use to
        /// tell them apart.
        /// </summary>
        private readonly Dictionary<int, KeyRotationStateContainer> _stateContainer;
        /// <summary>
        /// True once this node's row is known to exist, either because refresh found it or because
        /// a write succeeded; it switches StoreState from the insert query to the update query.
        /// </summary>
        private bool _stateIsStored;

        /// <summary>
        /// Dirty flag, set by every change and cleared when a snapshot is serialized; TimerAction
        /// and Shutdown write only when it is set.
        /// </summary>
        private bool _stateUpdated;
        /// <summary>
        /// Throttle gate: StoreState clears it before each write, and only TimerAction or Shutdown
        /// set it again, so changes in between only mark _stateUpdated.
        /// </summary>
        private bool _canStore = true;

        /// <summary>
        /// Newest row timestamp read so far; while it still holds the default value, refresh
        /// applies no timestamp filter.
        /// </summary>
        private DateTime _lastUpdateTimestamp;

        /// <summary>
        /// Built once and reused for every write; only the state parameter is replaced before each
        /// execution.
        /// </summary>
        private readonly SqlExecutableQueryBuilder _stateInsertQuery;
        private readonly SqlExecutableQueryBuilder _stateUpdateQuery;

        private readonly ITimer _storeTimer;

        public StateManager(
            ILogger logger,
            IConfigurationProvider configProvider,
            IDateTimeProvider dateTimeProvider,
            ITimerProvider timerProvider,
            IDataConnectionFactory dataConnectionFactory)
        {
            _logger = logger;
            _webfarmSettings = configProvider.GetConfiguration<WebfarmSettings>();
            _dateTimeProvider = dateTimeProvider;

            _stateContainer = new Dictionary<int, KeyRotationStateContainer>();

            // A single connection serves the whole lifetime: both prebuilt queries and every
            // refresh run on it.
            _dataConnection = dataConnectionFactory.GetConnection();

            _stateInsertQuery = InitStateInsertQuery(_dataConnection);
            _stateUpdateQuery = InitStateUpdateQuery(_dataConnection);

            // The timer is created here but not started; StoreState starts it after each write.
            _storeTimer = timerProvider.CreateTimer(TimerAction, TimeSpan.FromSeconds(UpdateWaitTimeSeconds));
        }

        public void Initialize()
        {
            // The init pass reads every stored row, this node's own included, whether or not a
            // webfarm is configured, so state written earlier is loaded back.
            RefreshState(isInit: true);
        }

        public void Shutdown()
        {
            // The timer is stopped and the gate is forced open, so a change made inside a throttle
            // window is still written; startTimer false keeps the timer from being restarted just
            // before the connection goes away.
            _storeTimer.Stop();
            _canStore = true;
            if (_stateUpdated) StoreState(startTimer: false);
            // Disposed last because the insert and update queries were built on this connection.
            _dataConnection.Dispose();
        }

        public IEnumerable<KeyRotationStateContainer> GetAllStates()
        {
            // Returns a snapshot of the collection, taken under the lock, without refreshing from
            // the database.
            lock (_lock)
            {
                return _stateContainer.Values.ToArray();
            }
        }

        public KeyRotationStateContainer GetState(int orgId)
        {
            // Pulls in rows written by other nodes since the last read, which does nothing outside
            // a webfarm. It then returns the stored container itself, or a fresh NotRotating one
            // that is not added to the dictionary.
            RefreshState(isInit: false);

            return GetCurrentState(orgId);
        }

        public KeyRotationStateContainer BeginEstimate(int orgId)
        {
            lock (_lock)
            {
                // Each mutator changes the container returned by Copy and then replaces the
                // dictionary entry with it through SetState.
                var state = CopyState(orgId);

                state.State = KeyRotationState.EstimatingEncryption;
                // Starts a new estimate record, so figures from any earlier estimate are
                // discarded.
                state.EstimateState = new KeyRotationEstimateState {
                    TimeStarted = _dateTimeProvider.GetNow()
                };

                // SetState runs inside this lock, so any database write it triggers also happens
                // while the lock is held.
                SetState(orgId, state);

                return state;
            }
        }

        public KeyRotationStateContainer CompleteEstimate(int orgId, EstimateInfo estimateInfo)
        {
            lock (_lock)
            {
                var state = CopyState(orgId);

                state.State = KeyRotationState.EstimatedEncryption;
                // Expects an EstimateState created by BeginEstimate; the empty status built for an
                // unknown org has it set to null.
                state.EstimateState.EstimatedSeconds = estimateInfo.EstimatedSeconds;
                state.EstimateState.TotalEncryptedFiles = estimateInfo.TotalEncryptedFiles;
                state.EstimateState.TotalEncryptedFileBytes = estimateInfo.TotalEncryptedFileBytes;
                state.EstimateState.TotalEncryptedDatabaseFields = estimateInfo.TotalEncryptedDatabaseFields;
                state.EstimateState.FieldsPerSecondConversionRate = estimateInfo.FieldsPerSecondConversionRate;
                state.EstimateState.BytesPerSecondConversionRate = estimateInfo.BytesPerSecondConversionRate;

                SetState(orgId, state);

                return state;
            }
        }

        public KeyRotationStateContainer BeginRotation(
            int orgId,
            KeyRotationState startingState,
            KeyRotationSchedule schedule,
            DateTime nextScheduledEvent)
        {
            lock (_lock)
            {
                var state = CopyState(orgId);

                state.State = startingState;
                // Totals and the remaining-time figure are seeded from the estimate, so this
                // expects a completed estimate. Both failure lists start empty.
                state.RotationState = new KeyRotationRotationState {
                    TimeStarted = _dateTimeProvider.GetNow(),
                    Schedule = schedule,
                    NextScheduledEvent = nextScheduledEvent,
                    TotalEncryptedFiles = state.EstimateState.TotalEncryptedFiles,
                    TotalEncryptedFileBytes = state.EstimateState.TotalEncryptedFileBytes,
                    TotalEncryptedDatabaseFields = state.EstimateState.TotalEncryptedDatabaseFields,
                    EstimatedSecondsRemaining = state.EstimateState.EstimatedSeconds,
                    FailedEncryptedFields = new List<FailedEncryptedField>(),
                    FailedEncryptedFiles = new List<FailedEncryptedFile>()
                };

                SetState(orgId, state);

                return state;
            }
        }

        public KeyRotationStateContainer SetRotationProgress(int orgId, RotationProgressInfo progressInfo, int runtimeSeconds, int estimatedSecondsRemaining)
        {
            lock (_lock)
            {
                var state = CopyState(orgId);

                // Each nullable progress field overwrites the stored value only when it is
                // supplied, so a partial report keeps earlier counts. For example, a report
                // carrying only CompletedEncryptedFiles = 40 leaves the byte and field counts
                // unchanged.
                if (progressInfo.CompletedEncryptedFiles != null)
                {
                    state.RotationState.CompletedEncryptedFiles = progressInfo.CompletedEncryptedFiles.Value;
                }
                if (progressInfo.TotalEncryptedFiles != null)
                {
                    state.RotationState.TotalEncryptedFiles = progressInfo.TotalEncryptedFiles.Value;
                }
                if (progressInfo.CompletedEncryptedFileBytes != null)
                {
                    state.RotationState.CompletedEncryptedFileBytes = progressInfo.CompletedEncryptedFileBytes.Value;
                }
                if (progressInfo.TotalEncryptedFileBytes != null)
                {
                    state.RotationState.TotalEncryptedFileBytes = progressInfo.TotalEncryptedFileBytes.Value;
                }
                if (progressInfo.CompletedEncryptedDatabaseFields != null)
                {
                    state.RotationState.CompletedEncryptedDatabaseFields = progressInfo.CompletedEncryptedDatabaseFields.Value;
                }
                if (progressInfo.TotalEncryptedDatabaseFields != null)
                {
                    state.RotationState.TotalEncryptedDatabaseFields = progressInfo.TotalEncryptedDatabaseFields.Value;
                }
                if (progressInfo.LastConvertedFileId != null)
                {
                    state.RotationState.LastConvertedFileId = progressInfo.LastConvertedFileId;
                }
                if (progressInfo.LastConvertedEncryptedDatabaseField != null)
                {
                    state.RotationState.LastConvertedEncryptedDatabaseField = progressInfo.LastConvertedEncryptedDatabaseField;
                }
                if (progressInfo.FailedEncryptedFiles != null)
                {
                    state.RotationState.FailedEncryptedFiles = progressInfo.FailedEncryptedFiles;
                }
                if (progressInfo.FailedEncryptedFields != null)
                {
                    state.RotationState.FailedEncryptedFields = progressInfo.FailedEncryptedFields;
                }
                // These three are overwritten on every call, and CurrentStep is overwritten even
                // when the report carries null.
                state.RotationState.RuntimeSeconds = runtimeSeconds;
                state.RotationState.EstimatedSecondsRemaining = estimatedSecondsRemaining;
                state.RotationState.CurrentStep = progressInfo.CurrentStep;

                SetState(orgId, state);

                return state;
            }
        }

        public KeyRotationStateContainer SetRotationSchedule(int orgId, KeyRotationSchedule newSchedule, DateTime nextScheduledEvent)
        {
            lock (_lock)
            {
                var state = CopyState(orgId);

                state.RotationState.Schedule = newSchedule;
                state.RotationState.NextScheduledEvent = nextScheduledEvent;

                SetState(orgId, state);

                return state;
            }
        }

        public KeyRotationStateContainer PauseRotation(int orgId, bool isSchedule, DateTime nextScheduledEvent = default(DateTime))
        {
            lock (_lock)
            {
                var state = CopyState(orgId);

                // A schedule-driven pause gives PausedOnSchedule, any other pause gives
                // PausedOffSchedule. NextScheduledEvent changes only for a schedule pause that
                // passes a non-default time.
                state.State = isSchedule ? KeyRotationState.PausedOnSchedule : KeyRotationState.PausedOffSchedule;
                if (isSchedule && nextScheduledEvent != default(DateTime))
                {
                    state.RotationState.NextScheduledEvent = nextScheduledEvent;
                }

                SetState(orgId, state);

                return state;
            }
        }

        public KeyRotationStateContainer ResumeRotation(int orgId, bool isSchedule, bool isOffSchedule, DateTime nextScheduledEvent = default(DateTime))
        {
            lock (_lock)
            {
                var state = CopyState(orgId);

                // Trace: isSchedule false with isOffSchedule true gives PausedOnSchedule; the
                // other three combinations give EncryptingOnSchedule.
                state.State = (!isSchedule && isOffSchedule)
                    ? KeyRotationState.PausedOnSchedule
                    : KeyRotationState.EncryptingOnSchedule;
                // As in PauseRotation, the default DateTime means NextScheduledEvent is left as it
                // is.
                if (isSchedule && nextScheduledEvent != default(DateTime))
                {
                    state.RotationState.NextScheduledEvent = nextScheduledEvent;
                }

                SetState(orgId, state);

                return state;
            }
        }

        public KeyRotationStateContainer RecordRotationError(int orgId, FailedEncryptedData rotationError)
        {
            lock (_lock)
            {
                var state = CopyState(orgId);

                // Routes the error by its runtime type into the matching list. An unrecognised
                // subtype is logged as an exception rather than thrown, and the unchanged copy is
                // still stored.
                switch (rotationError)
                {
                    case FailedEncryptedFile failedFileInfo:
                        state.RotationState.FailedEncryptedFiles.Add(failedFileInfo);
                        break;
                    case FailedEncryptedField failedFieldInfo:
                        state.RotationState.FailedEncryptedFields.Add(failedFieldInfo);
                        break;
                    default:
                        var ex = new ArgumentException("Unknown rotation error info type " + rotationError.GetType().Name);
                        _logger.Exception($"{nameof(StateManager)}.{nameof(RecordRotationError)}", ex);
                        break;
                }

                SetState(orgId, state);

                return state;
            }
        }

        public KeyRotationStateContainer ResolveRotationError(int orgId, FailedEncryptedData rotationError)
        {
            lock (_lock)
            {
                var state = CopyState(orgId);

                switch (rotationError)
                {
                    case FailedEncryptedFile failedFileInfo:
                        // List.Remove drops the first element equal to the argument under the
                        // type's default equality; if none matches, the list is unchanged but the
                        // state is still stored.
                        state.RotationState.FailedEncryptedFiles.Remove(failedFileInfo);
                        break;
                    case FailedEncryptedField failedFieldInfo:
                        state.RotationState.FailedEncryptedFields.Remove(failedFieldInfo);
                        break;
                    default:
                        var ex = new ArgumentException("Unknown rotation error info type " + rotationError.GetType().Name);
                        _logger.Exception($"{nameof(StateManager)}.{nameof(ResolveRotationError)}", ex);
                        break;
                }

                SetState(orgId, state);

                return state;
            }
        }

        public KeyRotationStateContainer SetRotationFollowUp(int orgId, int followUpCount = 1)
        {
            lock (_lock)
            {
                var state = CopyState(orgId);

                // Marks a follow-up pass and clears both last-converted markers, so no saved
                // position from the earlier pass carries over.
                state.RotationState.IsFollowUp = true;
                state.RotationState.FollowUpCount = followUpCount;
                state.RotationState.LastConvertedFileId = null;
                state.RotationState.LastConvertedEncryptedDatabaseField = null;

                SetState(orgId, state);

                return state;
            }
        }

        public KeyRotationStateContainer CompleteRotation(int orgId)
        {
            lock (_lock)
            {
                var state = CopyState(orgId);

                // Changes only the state value to FinishingEncryption; the rotation figures are
                // kept.
                state.State = KeyRotationState.FinishingEncryption;

                SetState(orgId, state);

                return state;
            }
        }

        public void ResetState(int orgId)
        {
            lock (_lock)
            {
                // For an unknown org nothing changes and nothing is written.
                if (!_stateContainer.ContainsKey(orgId)) return;
                _stateContainer.Remove(orgId);
                _stateUpdated = true;
                _logger.Debug($"{nameof(StateManager)}.{nameof(ResetState)}: Removed key rotation state for org {orgId}");

                // The node's row is rebuilt from the remaining own-node entries, so the removal is
                // persisted like any other change.
                StoreState();
            }
        }

        private void RefreshState(bool isInit = false)
        {
            // we don't need to do all this db stuff if we don't have a webfarm
            if (!isInit && !_webfarmSettings.IsInWebfarm)
            {
                return;
            }

            // Rows are read oldest first, so a later row for the same org overwrites an earlier
            // one and _lastUpdateTimestamp ends at the newest value.
            var builder = new SQLBasicBuilder((IQueryFormatter)_dataConnection, (IRecordsetFactory)_dataConnection, StateStoreTable)
                .AddColumnsToSelect(StateStoreColumn, StateNodeColumn, StateTimestampColumn)
                .AddColumnToOrderBy(StateTimestampColumn, SQLBasicBuilder.OrderDirection.ASC);

            if (isInit)
            {
                _logger.Debug($"{nameof(StateManager)}.{nameof(RefreshState)}: Checking for all stored states from database...");
            }
            else
            {
                // Later refreshes read only other nodes' rows and, once a timestamp is known, only
                // rows written after it.
                builder
                    .AddAndColumnNotEqualsToWhere(StateNodeColumn, _webfarmSettings.NodeId, true);

                if (_lastUpdateTimestamp != default(DateTime))
                {
                    builder
                        .AddAndToWhere($"{_dataConnection.FormatName(StateTimestampColumn)} > {_dataConnection.FormatParameterName(StateTimestampColumn)}")
                        .WithParameter(StateTimestampColumn, _lastUpdateTimestamp);
                }

                _logger.Debug($"{nameof(StateManager)}.{nameof(RefreshState)}: Checking for stored states for other webfarm nodes from database...");
            }

            using (var rs = builder.SelectQuery())
            {
                while (!rs.EOF)
                {
                    // A null state column is read as an empty string before decoding.
                    var serializedState = rs.GetNonNull(StateStoreColumn, "");
                    var deserializedState = DeserializeState(serializedState);
                    var nodeId = Convert.ToInt32(rs[StateNodeColumn].Value);

                    // Assigned for every row; because of the ascending order, the last row leaves
                    // the newest timestamp.
                    _lastUpdateTimestamp = Convert.ToDateTime(rs[StateTimestampColumn].Value);

                    _logger.Debug($"{nameof(StateManager)}.{nameof(RefreshState)}: Found serialized state data" + (_webfarmSettings.IsInWebfarm ? $" for webfarm node {nodeId}" : ""));

                    lock (_lock)
                    {
                        // This node's own row arrives only in the init pass; finding it also means
                        // the update query is used from then on instead of the insert.
                        if (nodeId == _webfarmSettings.NodeId)
                        {
                            MergeStates(_stateContainer, deserializedState);
                            _stateIsStored = true;
                        }
                        else
                        {
                            // Another node's row replaces that node's whole set, so entries it
                            // owned are dropped first and orgs missing from its latest row
                            // disappear. For example, if node 2 held orgs 5 and 7 and its new row
                            // lists only 5, org 7 is removed. ToArray collects the keys first so
                            // the dictionary is not changed while it is being enumerated.
                            foreach (var orgId in _stateContainer.Where(kvp => kvp.Value.NodeId == nodeId).Select(kvp => kvp.Key).ToArray())
                            {
                                _stateContainer.Remove(orgId);
                            }
                            MergeStates(_stateContainer, deserializedState);
                        }
                    }

                    rs.MoveNext();
                }
            }
        }

        private KeyRotationStateContainer GetCurrentState(int orgId)
        {
            // Returns the stored instance itself; mutators go through CopyState rather than change
            // it directly.
            if (_stateContainer.TryGetValue(orgId, out var orgStateContainer))
            {
                _logger.Debug($"{nameof(StateManager)}.{nameof(GetCurrentState)}: Found status in state container for org {orgId}: {orgStateContainer}");
                return orgStateContainer;
            }
            _logger.Debug($"{nameof(StateManager)}.{nameof(GetCurrentState)}: No status in state container for org {orgId}, returning empty status");
            // The empty status is built on demand and not stored, so each read of an unknown org
            // gets a new instance.
            return GetEmptyStatus(orgId);
        }

        private KeyRotationStateContainer CopyState(int orgId)
        {
            return GetCurrentState(orgId).Copy();
        }

        private static void MergeStates(Dictionary<int, KeyRotationStateContainer> currentState, Dictionary<int, KeyRotationStateContainer> newState)
        {
            foreach (var orgId in newState.Keys)
            {
                // Overwrites by org id; orgs present only in currentState are left alone.
                currentState[orgId] = newState[orgId];
            }
        }

        private void SetState(int orgId, KeyRotationStateContainer newState)
        {
            // Every change marks the state dirty and attempts a write; inside a throttle window
            // the write is skipped and left to the timer.
            _stateContainer[orgId] = newState;
            _stateUpdated = true;
            _logger.Debug($"{nameof(StateManager)}.{nameof(SetState)}: Set status in state container for org {orgId}: {newState}");
            StoreState();
        }

        private KeyRotationStateContainer GetEmptyStatus(int orgId)
        {
            // The empty status is stamped with this node's id, so once a mutator stores it, it
            // becomes part of this node's persisted row.
            return new KeyRotationStateContainer {
                NodeId = _webfarmSettings.NodeId,
                OrgId = orgId,
                State = KeyRotationState.NotRotating,
                EstimateState = null,
                RotationState = null
            };
        }

        private void StoreState(bool startTimer = true)
        {
            string serializedState;
            lock (_lock)
            {
                // A closed gate means a write already happened in the current timer window; the
                // change stays flagged in _stateUpdated for TimerAction.
                if (!_canStore) return;

                _logger.Debug($"{nameof(StateManager)}.{nameof(StoreState)}: serializing state" + (_webfarmSettings.IsInWebfarm ? $" for node {_webfarmSettings.NodeId}" : ""));
                _canStore = false;
                _stateUpdated = false;
                // The flags are reset and the snapshot taken under the lock. Only entries owned by
                // this node are serialized, so data read from other nodes is not written into this
                // node's row.
                serializedState = SerializeState(ExtractNodeState(_stateContainer, _webfarmSettings.NodeId));
            }

            _logger.Debug($"{nameof(StateManager)}.{nameof(StoreState)}: storing state");
            // The query runs outside this method's own lock block, although callers such as
            // SetState still hold the lock around it.
            var stateQuery = _stateIsStored
                ? _stateUpdateQuery
                : _stateInsertQuery;

            // Only the state value is replaced here; the node id was fixed when the queries were
            // built.
            stateQuery.Parameters[StateStoreColumn] = serializedState;
            // A failed execution leaves _stateIsStored unchanged, so a failed insert is attempted
            // again as an insert on the next write.
            if (stateQuery.Execute())
            {
                _stateIsStored = true;
            }

            if (startTimer)
            {
                _logger.Debug($"{nameof(StateManager)}.{nameof(StoreState)}: starting timer");

                // Starting the timer begins the next throttle window; TimerAction reopens the gate
                // when it fires.
                _storeTimer.Start();
            }
        }

        private void TimerAction()
        {
            _logger.Debug($"{nameof(StateManager)}.{nameof(TimerAction)}: timer triggered, setting _canStore=true; (_stateUpdated={_stateUpdated})");
            // Reopens the gate and writes only if something changed since the last write; if
            // nothing changed, StoreState is not called and so does not restart the timer.
            _canStore = true;
            if (_stateUpdated) StoreState();
        }

        private SqlInsertBuilder InitStateInsertQuery(IDataConnection dataConnection)
        {
            // The insert stores this node's id, a current timestamp column and a placeholder state
            // value that StoreState replaces before each execution.
            return new SqlInsertBuilder((IQueryFormatter)dataConnection, (IQueryExecuter)dataConnection, StateStoreTable)
                .AddColumnValue(StateNodeColumn, _webfarmSettings.NodeId, true)
                .AddCurrentTimestampColumn(StateTimestampColumn)
                .AddColumnValue(StateStoreColumn, string.Empty, true);
        }

        private SqlUpdateBuilder InitStateUpdateQuery(IDataConnection dataConnection)
        {
            // The update rewrites the row whose node column equals this node's id, refreshing its
            // timestamp and state.
            return new SqlUpdateBuilder((IQueryFormatter)dataConnection, (IQueryExecuter)dataConnection, StateStoreTable)
                .AddColumnValue(StateNodeColumn, _webfarmSettings.NodeId, true)
                .AddCurrentTimestampColumn(StateTimestampColumn)
                .AddColumnValue(StateStoreColumn, string.Empty, true)
                .AddAndColumnEqualsToWhere(StateNodeColumn, _webfarmSettings.NodeId)
                .AllowNoWhereClauses(true);
        }

        private static Dictionary<int, KeyRotationStateContainer> ExtractNodeState(
            Dictionary<int, KeyRotationStateContainer> allState, int nodeId)
        {
            // Keeps only entries whose NodeId matches, so entries read from other nodes stay out
            // of this node's row.
            return allState
                .Where(kvp => kvp.Value.NodeId == nodeId)
                .ToDictionary(kvp => kvp.Key, kvp => kvp.Value);
        }

        /// <summary>
        /// The dictionary is written with Newtonsoft's BSON writer and then Base64-encoded, so the
        /// binary payload is stored as a string.
        /// </summary>
        private static string SerializeState(Dictionary<int, KeyRotationStateContainer> state)
        {
            JsonSerializer serializer = new JsonSerializer();

            byte[] data;
            using (MemoryStream ms = new MemoryStream())
            using (BsonDataWriter writer = new BsonDataWriter(ms))
            {
                serializer.Serialize(writer, state);
                data = ms.ToArray();
            }
            return Convert.ToBase64String(data);
        }

        private static Dictionary<int, KeyRotationStateContainer> DeserializeState(string serializedData)
        {
            JsonSerializer serializer = new JsonSerializer();

            // Reverses SerializeState: Base64 text back to bytes, then BSON back to the dictionary
            // keyed by org id.
            byte[] data = Convert.FromBase64String(serializedData);
            Dictionary<int, KeyRotationStateContainer> state;
            using (MemoryStream ms = new MemoryStream(data))
            using (BsonDataReader reader = new BsonDataReader(ms))
            {
                state = serializer.Deserialize<Dictionary<int, KeyRotationStateContainer>>(reader);
            }
            return state;
        }
    }
}
