/*
 * Implements the transfer status reporter as a no-op: every call returns at once with an
 * error-free result, and no connection is ever opened.
 */
using System;
using ValvoVex.DMZ.Application.Contracts.Common;
using ValvoVex.DMZ.Application.Contracts.TransferStatus;
using ValvoVex.DMZ.Application.Contracts.TransferStatus.Service;

namespace ValvoVex.DMZ.Application.TransferStatus.Service
{
    public class NullActiveTransfersUpdateService : IActiveTransfersUpdateService
    {
        public ActiveTransferStatusUpdateResult Init (out long xferId, int nodeNum, TransferDirectionEnum direction,
            int orgId, string userId, string userLoginName, string userRealName, string userIp,
            DateTime timeStarted, long resumeAtBytes, long totalBytes, string fileId,
            string filename, string folderId, string folderPath, int folderType,
            string agentBrand, string agentVersion, TransferModuleEnum module)
        {
            // Every transfer receives the same id, 1, because no ids are tracked.
            xferId = 1;
            return new ActiveTransferStatusUpdateResult ();
        }

        public ActiveTransferStatusUpdateResult Update (long xferId, long currentBytes)
        {
            return new ActiveTransferStatusUpdateResult ();
        }

        public ActiveTransferStatusUpdateResult Complete (long xferId)
        {
            return new ActiveTransferStatusUpdateResult ();
        }

        public ActiveTransferStatusUpdateResult End (long xferId, DateTime timeEnded, int errorCode, string statusMessage, bool integrityVerified)
        {
            return new ActiveTransferStatusUpdateResult ();
        }

        public bool InitStatusConnection()
        {
            // Reports success so that callers proceed as if a connection existed.
            return true;
        }

        public void Dispose()
        {
            // Since this is doing nothing, I'm going to assume there's no need for a destructor.
        }
    }

}
