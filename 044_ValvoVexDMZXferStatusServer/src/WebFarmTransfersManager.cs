using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.XferStatusServer.Contracts;
using ValvoVex.DMZ.XferStatusServer.Infrastructure;
using ValvoVex.XferStatusServer.StatusApi;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace ValvoVex.DMZ.XferStatusServer
{
    /// <summary>
    /// Shares local state with other nodes through the database and serves the combined live and
    /// history view back.
    /// </summary>
    public class WebFarmTransfersManager : TransfersManager
    {
        readonly ILogger _logger;
        readonly IXferStatusDao _statusDao;
        readonly IPerfCtrs _perfCounters;

        private IEnumerable<long> _previousLiveXferIds = new List<long>();

        private ConcurrentDictionary<long, XferStatusDto> _histStatusDataCache;
        private long _histRecordId;
        private int _farmNode;

        public WebFarmTransfersManager(IClock clock, ILogger logger, IXferStatusDao statusDao, IPerfCtrs perfCounters)
            : base(clock, logger, perfCounters)
        {
            _logger = logger;
            _statusDao = statusDao;
            _perfCounters = perfCounters;
            _histStatusDataCache = new ConcurrentDictionary<long, XferStatusDto>(); // may be populated for web farms
        }

        /// <summary>
        /// Only call this method once on startup.
        /// </summary>
        public override void Init(int nodeNum, int dataSyncInterval, long stalledEntryAgeTicks, long stalledToFailedAgeTicks)
        {
            _farmNode = nodeNum;
            _statusDao.InitWebFarmState(_farmNode);
            // The history record id must be read before the timers start in base Init, since
            // SyncDataPart sends it on the first tick.
            _histRecordId = _statusDao.GetCurrentHistRecordId(_farmNode);
            base.Init(nodeNum, dataSyncInterval, stalledEntryAgeTicks, stalledToFailedAgeTicks);
        }

        public override IList<XferStatusDto> GetHistTransferData()
        {
            _logger.Debug("GetHistTransferData");
            // Serves the cluster-wide history read from the database, not this node's in-memory
            // history.
            return _histStatusDataCache.Values.ToList();
        }

        protected override IList<XferStatusDto> GetLocalLiveTransferData()
        {
            // Only this node's transfers are written out and checked for stalls; entries from
            // other nodes are left to their own node.
            return base.GetLocalLiveTransferData().Where(v => v.NodeNum == _farmNode).ToList(); // only local web node.
        }

        protected override void ManageHistData()
        {
            ManageHistRecords();
        }

        /// <summary>
        /// Syncs this node's live/hist transfer data into the persistent storage, then refreshes
        /// the local live data and the hist cache from it.
        /// </summary>
        protected override void SyncDataPart()
        {
            _statusDao.UpdateWebFarmState(_farmNode, _histRecordId, GetLocalLiveTransferData(), _histStatusInMemData.Values);

            var xferStatuses = _statusDao.GetWebFarmLiveXfers(_farmNode); // even if we are not a web farm, we will return a list with just our node's live xfers.
            foreach(var status in xferStatuses)
            {
                _logger.Debug($"{nameof(SyncDataPart)}: Adding transfer data for xferId {status.XferId}");
                // Database entries overwrite local objects with the same id, including this node's
                // own, each cycle.
                AddTransferData(status); // always update local list with xfers from database.
            }

            foreach(long xferId in _previousLiveXferIds)
            {
                // Ids seen last cycle but no longer in the database are dropped; ids never seen in
                // the database are not touched here.
                if(!xferStatuses.Any(x => x.XferId == xferId))
                {
                    _logger.Debug($"{nameof(SyncDataPart)}: Removing transfer data for xferId {xferId}");
                    TryRemoveLiveData(xferId);
                }
            }

            // Kept as a lazy query over xferStatuses; it is evaluated on the next cycle against
            // that same collection.
            _previousLiveXferIds = xferStatuses.Select(x => x.XferId);

            var histStatuses = _statusDao.GetWebFarmHistXfers(0, default(DateTime?));
            var histStatusConcurrentDictionary = new ConcurrentDictionary<long, XferStatusDto>();

            foreach(var histStatus in histStatuses)
            {
                histStatusConcurrentDictionary.TryAdd(histStatus.XferId, histStatus);
            }

            // The whole cache is swapped at once so readers see either the old or the new set,
            // never a partial one.
            Interlocked.Exchange(ref _histStatusDataCache, histStatusConcurrentDictionary);
        }

        private void ManageHistRecords()
        {
            // close the old rec, create a new one with a new ID
            long previousHistRecordId = _histRecordId;
            // The new id is stored only when it is above zero; otherwise the current record id
            // stays in use and the old data is not moved.
            long newHistRecordId = _statusDao.InsertNewHistRecord(_farmNode);
            if (newHistRecordId > 0)
            {
                _histRecordId = newHistRecordId;
                // atomic exchange of old records with new records.
                var oldRecords = Interlocked.Exchange(ref _histStatusInMemData, new ConcurrentDictionary<long, XferStatusDto>());

                // so as we change the "current hist. records id" and move the data into the previous hist record, there may be a window where
                // other rest requests can complete and add more history. They would get added to the next hist record, but not get included
                // in the xfers table. This is just a small window, next time the history is sync'ed they will get added.
                _statusDao.UpdateHistRecord(previousHistRecordId, oldRecords.Values);

                // delete old historical records for this node (other nodes cleanup their own records)
                _statusDao.DeleteOldHistRecords(_farmNode);
            }
        }
    }
}
