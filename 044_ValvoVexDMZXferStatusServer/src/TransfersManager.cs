using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.XferStatusServer.Contracts;
using ValvoVex.DMZ.XferStatusServer.Infrastructure;
using AutoMapper;
using ValvoVex.XferStatusServer.StatusApi;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace ValvoVex.DMZ.XferStatusServer
{
    /// <summary>
    /// Class for managing transfers.
    /// Used by the XferStatusService; the web farm version derives from this transfer manager.
    /// </summary>
    public class TransfersManager : ITransfersManager, IDisposable
    {
        /// <summary>
        /// Checked by the sync cycle, so history is managed at most once per sync tick after the
        /// two minutes pass; its granularity depends on the sync interval.
        /// </summary>
        protected const int HIST_MGMT_TIMER_MS = (int)1000 * 60 * 2; // two minutes
        /// <summary>
        /// 8,000,000,000 ticks at 10,000,000 ticks per second is 800 seconds.
        /// </summary>
        const long MAX_ENTRY_AGE_TICKS = 800L * 1000 * 1000 * 10;
        /// <summary>
        /// Completed history older than 3,700 seconds by start time is dropped from memory.
        /// </summary>
        const int MAX_RECENTLY_COMPLETED_SECS = 60 * 60 + 100; // one hour plus 100 seconds.
        /// <summary>
        /// Sentinel for a size not known during the transfer; on successful end the total is then
        /// taken from the bytes moved.
        /// </summary>
        const long UNKNOWN_TOTAL_SIZE = -1;

        readonly ConcurrentDictionary<long, XferStatusDto> _liveStatusData;
        protected ConcurrentDictionary<long, XferStatusDto> _histStatusInMemData;

        readonly IClock _clock;
        readonly ILogger _logger;
        readonly IPerfCtrs _perfCounters;

        /// <summary>
        /// Used with Interlocked.Exchange so that overlapping timer callbacks skip a cycle instead
        /// of running two syncs at once.
        /// </summary>
        private int _dbSyncing; // 0 == not syncing, 1 == syncing
        private bool _isTimeToManageHistData;
        private long _stalledEntryAgeTicks;
        private long _stalledToFailedAgeTicks;

        private ITimer _dataSyncTimer;
        private ITimer _histMgmtTimer;

        public TransfersManager(IClock clock, ILogger logger, IPerfCtrs perfCounters)
        {
            _clock = clock;
            _logger = logger;
            _perfCounters = perfCounters;
            _liveStatusData = new ConcurrentDictionary<long, XferStatusDto>();
            _histStatusInMemData = new ConcurrentDictionary<long, XferStatusDto>();
        }

        /// <summary>
        /// Only call this method once on startup.
        /// </summary>
        public virtual void Init(int nodeNum, int dataSyncInterval, long stalledEntryAgeTicks, long stalledToFailedAgeTicks)
        {
            // The history timer only raises a flag; the work itself runs inside SyncData under the
            // sync guard, so it never overlaps a sync.
            _histMgmtTimer = _clock.StartTimer(() => _isTimeToManageHistData = true, HIST_MGMT_TIMER_MS);

            _stalledEntryAgeTicks = stalledEntryAgeTicks;
            _stalledToFailedAgeTicks = stalledToFailedAgeTicks;
            // Thresholds are stored before the sync timer starts so the first tick never compares
            // against zero thresholds.
            _dataSyncTimer = _clock.StartTimer(SyncData, dataSyncInterval);
        }

        /// <summary>
        /// This method is a memory cache for the web farm version of this class.
        /// </summary>
        public ICollection<XferStatusDto> GetLiveTransferData()
        {
            // Returns the dictionary's live value collection; callers see later changes and the
            // entries themselves, not copies.
            return _liveStatusData.Values;
        }

        /// <summary>
        /// This method is a memory cache for the web farm version of this class.
        /// </summary>
        public virtual IList<XferStatusDto> GetHistTransferData()
        {
            return _histStatusInMemData.Values.ToList();
        }

        /// <summary>
        /// Entry point for an xfer starting. Will track the transfer data and include it when
        /// requestors ask for all data. Should never be called with XferStatusDto that indicates completed transfers.
        /// </summary>
        public void AddTransferData(XferStatusDto status)
        {
            _logger.Debug($"Adding transfer data for xferid {status.XferId}");
            // Indexer assignment overwrites any existing entry for the same id, so repeated adds
            // from a database refresh replace the local object.
            _liveStatusData[status.XferId] = status;
            _perfCounters.RegisterXferStart(status);
            // Current counts are recomputed from scratch over all live entries on every add, so
            // the cost grows with the number of live transfers.
            UpdateCurrentCounters();
        }

        protected void TryRemoveLiveData(long xferId)
        {
            XferStatusDto dummy;
            _liveStatusData.TryRemove(xferId, out dummy);
        }

        /// <summary>
        /// Handler for periodic updates from the various transfer engines. Updates internal data
        /// structures so that requestors that ask for the data get the most up to dated values.  This
        /// method can also called to cause a completed transfer to be marked as having non-zero current and total
        /// byte amounts for interested clients. Once a record is marked Completed in the live data, no additional updates to the totals
        /// are allowed - because otherwise a client will flip back to the percentage-completed case.
        /// </summary>
        public XferStatusDto UpdateTransferData(long xferId, long tickCount, long currentBytes)
        {
            _logger.Debug($"Updating transfer data for xferid {xferId}");
            XferStatusDto status;
            if (_liveStatusData.TryGetValue(xferId, out status))
            {
                var clone = UpdateTransfer(status, tickCount, currentBytes);
                // TryUpdate only succeeds if the entry is still the same object read above; if
                // another thread replaced it, this update is lost but the clone is still returned.
                _liveStatusData.TryUpdate(xferId, clone, status);
                return clone;
            }

            XferStatusDto oldStatus;
            if (_histStatusInMemData.TryGetValue(xferId, out oldStatus))
            {
                // An update for a transfer already in history revives it: it is moved back to live
                // and marked Active.
                var clone = UpdateTransfer(oldStatus, tickCount, currentBytes);
                clone.TransferStatus = TransferStatusEnum.Active;
                XferStatusDto dummy;
                _histStatusInMemData.TryRemove(xferId, out dummy);
                _liveStatusData.TryAdd(xferId, clone);

                return clone;
            }

            return null;
        }

        private XferStatusDto UpdateTransfer(XferStatusDto currentStatus, long tickCount, long currentBytes)
        {
            // Works on a mapped copy so readers holding the old object never see a half-updated
            // record.
            var status = Mapper.Map<XferStatusDto>(currentStatus);
            status.LatestStatusUpdateTickCount = tickCount;
            // currentBytes counts from the resume point; for example ResumedAtBytes 1,000 plus 500
            // reported gives CurrentBytes 1,500.
            status.CurrentBytes = status.ResumedAtBytes + currentBytes;
            double elapsedSecondsSinceTransferStarted = (_clock.Now - DateTime.FromBinary(currentStatus.TimeStarted)).TotalSeconds;
            // The rate uses only the bytes of this session over time since start; for example 500
            // bytes after 10 seconds gives 50 bytes per second.
            status.TransferRate = Convert.ToInt64(currentBytes / elapsedSecondsSinceTransferStarted);
            return status;
        }

        /// <summary>
        /// Entry point for a successful transfer.
        /// If we are unable to get the actual size during the transfer, we will set it equal to
        /// the currently-transferred size. We don't update the directory size after a
        /// transfer, because the value we will get back is just the total size of
        /// the directory.  We want to be consume only the size of the file that was transferred.
        /// </summary>
        public XferStatusDto CompleteTransfer(long xferId, long tickCount)
        {
            
            _logger.Debug($"Completing transfer for id {xferId}");
            XferStatusDto status;
            if(_liveStatusData.TryGetValue(xferId, out status))
            {
                var clone = Mapper.Map<XferStatusDto>(status);
                clone.LatestStatusUpdateTickCount = tickCount;
                // With an unknown total, CurrentBytes is left as last reported.
                if (clone.TotalBytes != UNKNOWN_TOTAL_SIZE)
                {
                    clone.CurrentBytes = clone.TotalBytes;
                }

                double elapsedSecondsSinceTransferStarted = (_clock.Now - DateTime.FromBinary(status.TimeStarted)).TotalSeconds;
                // Unlike UpdateTransfer, this rate uses CurrentBytes including any resumed offset.
                clone.TransferRate = Convert.ToInt64(clone.CurrentBytes / elapsedSecondsSinceTransferStarted);
                // The record stays in live data as Completed until EndTransfer moves it to
                // history; timer-based stall and rate logic skip Completed entries.
                clone.TransferStatus = TransferStatusEnum.Completed;
                _liveStatusData.TryUpdate(xferId, clone, status);
                return clone;
            }

            return null;
        }

        /// <summary>
        /// Entry point for xfer ending. 
        /// </summary>
        public XferStatusDto EndTransfer(long xferId, long timeEnded, int errorCode, string statusMessage, bool integrityVerified)
        {
            _logger.Debug($"Ending transfer for id {xferId}");
            XferStatusDto status;
            // Removed first so the record can be changed in place below without live readers
            // seeing the end state.
            if(_liveStatusData.TryRemove(xferId, out status))
            {
                ProcessCompletedTransfer(timeEnded, errorCode, statusMessage, integrityVerified, status);
                //After the completion of the xfer add it to the hist data.
                if(!_histStatusInMemData.TryAdd(xferId, status))
                {
                    _logger.Error($"Failed adding historical transfer data to memory. XferId ${xferId} OrgId ${status.OrgId} FileId ${status.FileId}");
                }
            }
            // Counters register the end even when the id was not live; the returned status is then
            // null.
            _perfCounters.RegisterXferEnd(errorCode);
            UpdateCurrentCounters();

            return status;
        }

        private void UpdateCurrentCounters()
        {
            Dictionary<TransferModuleTypeEnum, Int64> dictByXferModule = new Dictionary<TransferModuleTypeEnum, Int64>();
            Dictionary<int, Int64> dictByOrgId = new Dictionary<int, Int64>();
            
            //prepopulate dictionary with zero counts
            foreach (TransferModuleTypeEnum xfermodule in Enum.GetValues(typeof(TransferModuleTypeEnum))) 
            {
                dictByXferModule[xfermodule] = 0;
            }

            //count
            Int64 systemWideCounter = 0;
            foreach (XferStatusDto dto in _liveStatusData.Values)
            {
                systemWideCounter++;

                TransferModuleTypeEnum thisModule = dto.ModuleName;
                // Modules outside the enum's defined values still get a bucket here.
                if (!dictByXferModule.ContainsKey(thisModule))
                {
                    dictByXferModule[thisModule] = 0;
                }
                dictByXferModule[thisModule]++;

                if (!dictByOrgId.ContainsKey(dto.OrgId))
                {
                    dictByOrgId[dto.OrgId] = 0;
                }
                dictByOrgId[dto.OrgId]++;
            }


            _perfCounters.UpdateCurrentSystemWideXfers(systemWideCounter, dictByXferModule);
            _perfCounters.UpdatePerOrgCurrentXfers(dictByOrgId);
        }

        private void UpdateTimerDependentCounters()
        {
            long systemWideBytesPerSecondCounter = 0;

            long systemWideUploadBytesPerSecondCounter = 0;
            
            long systemWideDownloadBytesPerSecondCounter = 0;

            Dictionary<int, Int64> dict = new Dictionary<int, Int64>();
            Dictionary<int, Int64> dictUploads = new Dictionary<int, Int64>();
            Dictionary<int, Int64> dictDownloads = new Dictionary<int, Int64>();

            // Completed transfers still sit in live data but no longer contribute a rate.
            foreach (XferStatusDto dto in _liveStatusData.Values.Where(dto => dto.TransferStatus != TransferStatusEnum.Completed))
            {   
                
                systemWideBytesPerSecondCounter += dto.TransferRate;

                switch (dto.Direction)
                {
                    case TransferDirectionEnum.Upload:
                        systemWideUploadBytesPerSecondCounter += dto.TransferRate;

                        if (!dictUploads.ContainsKey(dto.OrgId))
                        {
                            dictUploads[dto.OrgId] = 0;
                        }
                        dictUploads[dto.OrgId] += dto.TransferRate;
                        break;

                    case TransferDirectionEnum.Download:
                        systemWideDownloadBytesPerSecondCounter += dto.TransferRate;

                        if (!dictDownloads.ContainsKey(dto.OrgId))
                        {
                            dictDownloads[dto.OrgId] = 0;
                        }
                        dictDownloads[dto.OrgId] += dto.TransferRate;
                        break;

                    default:
                        // An unknown direction throws out of the sync cycle; the finally in
                        // SyncData still clears the guard, but the rest of that cycle is skipped.
                        throw new NotSupportedException($"Unknown transfer direction value: {dto.Direction}");
                }

                if (!dict.Keys.Contains(dto.OrgId))
                {
                    dict[dto.OrgId] = 0;
                }
                dict[dto.OrgId] += dto.TransferRate;
            }
            _perfCounters.UpdateSystemWideCurrentBytesPerSec(systemWideBytesPerSecondCounter, systemWideUploadBytesPerSecondCounter, systemWideDownloadBytesPerSecondCounter);
            _perfCounters.UpdatePerOrgCurrentBytesPerSec(dict, dictUploads, dictDownloads);
        }


        /// <summary>
        /// Local live data. The list holds the live internal status objects, not copies.
        /// </summary>
        protected virtual IList<XferStatusDto> GetLocalLiveTransferData()
        {
            // A snapshot list, so callers may end or change transfers while iterating without
            // disturbing the dictionary enumeration.
            return _liveStatusData.Values.ToList();
        }

        private static void ProcessCompletedTransfer(long timeEnded, int errorCode, string statusMessage, bool integrityVerified, XferStatusDto status)
        {
            status.TimeEnded = timeEnded;
            status.TransferStatus = (errorCode == 0) ? TransferStatusEnum.Completed : TransferStatusEnum.Failed;
            status.StatusMessage = statusMessage;
            status.ErrorCode = errorCode;
            status.TransferRate = 0; // Transfer of a single file is completed so we no longer have a rate to list.
            status.IntegrityVerified = integrityVerified;

            if (errorCode == 0)
            {
                if (status.TotalBytes != UNKNOWN_TOTAL_SIZE)
                {
                    status.CurrentBytes = status.TotalBytes;
                }
                else
                {
                    // For a success with unknown size, the total becomes what was actually moved,
                    // so the record reads as 100 percent.
                    status.TotalBytes = status.CurrentBytes;
                }
            }
        }

        private void SyncData()
        {
            // check if it is time to sync - atomic and returns old value
            int wasSyncing = Interlocked.Exchange(ref _dbSyncing, 1);

            if (wasSyncing == 0) // if it wasn't syncing, it is now!
            {
                try
                {
                    // Stall detection runs before the failure transition so a transfer is first
                    // shown as Stalled before it is ended.
                    DetectStalledTransfers();
                    TransitionStalledToFailedIfNeeded();
                    SyncDataPart();
                    UpdateTimerDependentCounters();

                    if (_isTimeToManageHistData)
                    {
                        ManageHistData();
                        // Cleared after the work, so a flag set by the timer during ManageHistData
                        // is lost for that round.
                        _isTimeToManageHistData = false; // only manage hist data once per cycle.
                    }
                }
                finally
                {
                    // Reset in finally so an exception in any step does not block every later
                    // sync.
                    _dbSyncing = 0;
                }
            }
            else
            {
                _logger.Info("Didn't update web farm state because an update is already occurring.");
            }
        }

        protected virtual void ManageHistData()
        {
            RemoveOldHistData();
        }

        protected virtual void SyncDataPart()
        {
            // void on purpose
        }

        private void TransitionStalledToFailedIfNeeded()
        {
            // Mark dead transfers as failed if they have see no updates in a while.
            var now = _clock.Ticks;
            foreach (var dto in GetLocalLiveTransferData())
            {
                // The failure deadline counts from the last update and is the stall timeout plus
                // the extra wait; for example 600 plus 300 seconds fails at 900 seconds of
                // silence.
                if (now - dto.LatestStatusUpdateTickCount > _stalledToFailedAgeTicks + _stalledEntryAgeTicks)
                {
                    long failedStalledTimeoutSeconds = (_stalledToFailedAgeTicks + _stalledEntryAgeTicks)/ (1000 * 1000 * 10);
                    _logger.Debug($"{nameof(TransitionStalledToFailedIfNeeded)}: Transfer xferId {dto.XferId} is marked as failed after not receiving updates for {failedStalledTimeoutSeconds} seconds.");
                    // Code 1001 is nonzero, so the transfer is recorded as Failed and moved to
                    // history.
                    EndTransfer(dto.XferId, _clock.Now.ToBinary(), 1001, $"No data transmitted for {failedStalledTimeoutSeconds} seconds", false);
                }
            }
        }

        private void DetectStalledTransfers()
        {
            // Mark temporarily stalled transfers as active again (if they've received updates)
            // and mark them as stalled if they haven't received updates within the timeout.
            var now = _clock.Ticks;
            // Changes the shared live objects in place, not copies.
            foreach (var dto in GetLocalLiveTransferData().Where(dto => dto.TransferStatus != TransferStatusEnum.Completed))
            {
                if (now - dto.LatestStatusUpdateTickCount > _stalledEntryAgeTicks) // ADT-44440 - Full timeout should pass before marking transfer as Stalled
                {
                    dto.TransferStatus = TransferStatusEnum.Stalled;
                    dto.TransferRate = 0;
                }
                else
                {
                    dto.TransferStatus = TransferStatusEnum.Active;
                }
                _logger.Debug($"{nameof(DetectStalledTransfers)}: Set status {dto.TransferStatus}");
            }
        }

        public void Dispose()
        {
            _dataSyncTimer?.Dispose();
            _dataSyncTimer = null;
            _histMgmtTimer?.Dispose();
            _histMgmtTimer = null;
        }

        private void RemoveOldHistData()
        {
            var cutOffTime = _clock.Now.AddSeconds(-MAX_RECENTLY_COMPLETED_SECS);
            // Age is judged by start time, so a long transfer may be dropped soon after it ends.
            foreach (var kvp in _histStatusInMemData.Where(v => DateTime.FromBinary(v.Value.TimeStarted) < cutOffTime))
            {
                XferStatusDto value;
                _histStatusInMemData.TryRemove(kvp.Key, out value);
            }
        }
    }
}
