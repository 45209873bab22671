/*
 * Reports several transfers over one shared status-server connection, keeping a record per
 * transfer id with its last send tick and latest byte count. Init adds a record only after a
 * successful start report. Update and Complete throttle and timestamp through that record, and End
 * sends the stored byte count with the end report. Transfer ids are drawn again until they are not
 * already in the map.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.TransferStatus;
using ValvoVex.DMZ.Application.Contracts.Common;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.Application.TransferStatus.Service
{
    public class MultiFileActiveTransfersUpdateService : ActiveTransfersUpdateServiceBase
    {
        private class XferInfo 
        {
            public int LastUpdatedTimestamp;
            public long CurrentBytes;
        }
        /// <summary>
        /// Keyed by the id returned from Init; ids not present are served by throwaway records from
        /// GetXferInfo.
        /// </summary>
        private readonly Dictionary<long, XferInfo> _xferInfoMap;

        public MultiFileActiveTransfersUpdateService (ISILGetMsg i18N, ILogger logger)
            : base(i18N, logger)
        {
            _xferInfoMap = new Dictionary<long, XferInfo>();
        }

        public override ActiveTransferStatusUpdateResult Init (out long xferId,
            int nodeNum, TransferDirectionEnum direction,
            int orgId, string userId, string userLoginName, string userRealName, string userIP,
            System.DateTime timeStarted, long resumedAtBytes, long totalBytes, string fileId,
            string filename, string folderId, string folderPath, int folderType,
            string agentBrand, string agentVersion, TransferModuleEnum module)
        {
            var result = base.Init (out xferId, nodeNum, direction,
                orgId, userId, userLoginName, userRealName, userIP,
                timeStarted, resumedAtBytes, totalBytes, fileId, filename, folderId, folderPath, folderType,
                agentBrand, agentVersion, module);

            if (result.IsSuccessful)
            {
                // The clock starts at Init, so a transfer's first progress update is held back for
                // one interval. The -1 byte count is what End sends if no Update arrives.
                _xferInfoMap.Add (xferId, new XferInfo { LastUpdatedTimestamp = System.Environment.TickCount, CurrentBytes = -1});
            }
            return result;
        }

        public override ActiveTransferStatusUpdateResult Update (long xferId, long currentBytes)
        {
            var xferInfo = GetXferInfo (xferId);
            xferInfo.CurrentBytes = currentBytes;

            ActiveTransferStatusUpdateResult result;
            // Throttling is per transfer: with TimeInterval 2000, a transfer last sent 2500 ms ago
            // is forwarded, while one last sent 300 ms ago is not.
            if (System.Environment.TickCount - xferInfo.LastUpdatedTimestamp >= TimeInterval)
            {
                result = base.Update (xferId, currentBytes);
                xferInfo.LastUpdatedTimestamp = System.Environment.TickCount;
            }
            else
            {
                result = new ActiveTransferStatusUpdateResult ();
            }
            return result;
        }

        public override ActiveTransferStatusUpdateResult Complete (long xferId)
        {
            // Completion is always forwarded, and its tick restarts that transfer's throttle
            // window.
            GetXferInfo (xferId).LastUpdatedTimestamp = System.Environment.TickCount;
            return base.Complete (xferId);
        }

        public override ActiveTransferStatusUpdateResult End (long xferId, System.DateTime timeEnded, int errorCode, string statusMessage, bool integrityVerified)
        {
            var xferInfo = GetXferInfo(xferId);

            return End(xferId, xferInfo.CurrentBytes, timeEnded, errorCode, statusMessage, integrityVerified);
        }

        /// <summary>
        /// Closes the shared transport without disposing it, so a later call can reopen it through
        /// PerformTransferAction.
        /// </summary>
        public void Close()
        {
            TransportClose();
        }

        protected override long MakeXferStatusId()
        {
            long xferId;
            // Redrawing keeps Dictionary.Add in Init from throwing on an id that is already in
            // use.
            do
            {
                xferId = base.MakeXferStatusId();
            } while (_xferInfoMap.ContainsKey (xferId));
            return xferId;
        }

        private XferInfo GetXferInfo(long xferId)
        {
            XferInfo xferInfo;
            // An unknown id gets a fresh record that is not stored, so bytes recorded for it by
            // Update are lost and End sends -1.
            if (!_xferInfoMap.TryGetValue (xferId, out xferInfo))
            {
                xferInfo = new XferInfo() {LastUpdatedTimestamp = 0, CurrentBytes = -1};
            }
            return xferInfo;
        }
    }
}
