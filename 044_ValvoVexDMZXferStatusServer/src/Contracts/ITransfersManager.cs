/*
 * Contract for the store that the update handler feeds: a transfer is added as active, updated
 * with byte counts, completed, then ended, and live and historical lists can be read back.
 */
using System;
using System.Collections.Generic;
using ValvoVex.XferStatusServer.StatusApi;

namespace ValvoVex.DMZ.XferStatusServer.Contracts
{
    public class XferStatusHistoricalDataRequest
    {
        public int? OrgId { get; set; }
        public int HistoricalDataSecs { get; set; }
    }

    public interface ITransfersManager : IDisposable
    {
        void Init(int nodeNum, int dataSyncInterval, long stalledEntryAgeTicks, long stalledToFailedAgeTicks);

        ICollection<XferStatusDto> GetLiveTransferData();

        IList<XferStatusDto> GetHistTransferData();

        void AddTransferData(XferStatusDto status);

        /// <summary>
        /// The handler treats a null return as an unknown xferId and only logs a warning.
        /// </summary>
        XferStatusDto UpdateTransferData(long xferId, long tickCount, long currentBytes);

        XferStatusDto CompleteTransfer(long xferId, long tickCount);

        XferStatusDto EndTransfer(long xferId, long timeEnded, int errorCode, string statusMessage, bool integrityVerified);
    }
}
