/*
 * Throttles status reporting for a single transfer. Init or InitStatusConnection resets the shared
 * last-send tick and byte count. Update always records the latest byte count but forwards it to
 * the status server only once TimeInterval milliseconds have passed since the last send. End sends
 * the recorded count together with the end report and then closes the connection.
 */
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.TransferStatus;
using ValvoVex.DMZ.Application.Contracts.Common;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.Application.TransferStatus.Service
{
    public class ActiveTransfersUpdateService : ActiveTransfersUpdateServiceBase
    {
        /// <summary>
        /// Environment.TickCount at the last forwarded update, compared against TimeInterval in
        /// Update.
        /// </summary>
        private int _lastTimeStatusServerUpdated;
        private long _currentBytes;

        public ActiveTransfersUpdateService (ISILGetMsg i18N, ILogger logger)
            : base(i18N, logger) { }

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
                // After a successful Init the clock starts now, so the first progress update is
                // held back for a full interval.
                _lastTimeStatusServerUpdated = System.Environment.TickCount;
                _currentBytes = -1;
            }
            return result;
        }

        public override bool InitStatusConnection()
        {
            var success = base.InitStatusConnection();
            if (success)
            {
                // Backdating by one interval makes the next Update go straight to the server.
                _lastTimeStatusServerUpdated = System.Environment.TickCount - TimeInterval;
                _currentBytes = -1;
            }
            return success;
        }

        public override ActiveTransferStatusUpdateResult Update (long xferId, long currentBytes)
        {
            _currentBytes = currentBytes;
            ActiveTransferStatusUpdateResult result;
            // Example with TimeInterval 2000: an Update 500 ms after the last send returns an
            // empty result without contacting the server, while one at 2100 ms is forwarded and
            // restarts the clock.
            if (System.Environment.TickCount - _lastTimeStatusServerUpdated >= TimeInterval)
            {
                result = base.Update (xferId, currentBytes);
                _lastTimeStatusServerUpdated = System.Environment.TickCount;
            }
            else
            {
                result = new ActiveTransferStatusUpdateResult ();
            }
            return result;
        }

        public override ActiveTransferStatusUpdateResult End (long xferId, System.DateTime timeEnded, int errorCode, string statusMessage, bool integrityVerified)
        {
            // Calls the protected base overload with the last recorded byte count; if no Update
            // came after Init, -1 is sent.
            var result = this.End (xferId, _currentBytes, timeEnded, errorCode, statusMessage, integrityVerified);
            TransportClose ();
            return result;
        }
    }
}
