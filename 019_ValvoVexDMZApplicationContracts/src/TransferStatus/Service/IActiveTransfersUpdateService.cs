/*
 * Contract for tracking a live transfer. Init records the start details and hands back an id
 * through its out parameter. Update, Complete and End take that id to report the bytes so far,
 * completion and the final outcome. Each returns an ActiveTransferStatusUpdateResult, while
 * InitStatusConnection returns only a bool, and the service is disposable.
 */
using System;

namespace ValvoVex.DMZ.Application.Contracts.TransferStatus.Service
{
    public interface IActiveTransfersUpdateService : IDisposable
    {
        ActiveTransferStatusUpdateResult Init(
            out long xferId,
            int nodeNum,
            Common.TransferDirectionEnum direction,
            int orgId,
            string userId,
            string userLoginName,
            string userRealName,
            string userIP,
            DateTime timeStarted,
            long resumeAtBytes,
            long totalBytes,
            string fileId,
            string filename,
            string folderId,
            string folderPath,
            int folderType,
            string agentBrand,
            string agentVersion,
            TransferModuleEnum module);

        ActiveTransferStatusUpdateResult Update(
            long xferId,
            long currentBytes);

        ActiveTransferStatusUpdateResult Complete(long xferId);

        ActiveTransferStatusUpdateResult End(
            long xferId,
            DateTime timeEnded,
            int errorCode,
            string statusMessage,
            bool integrityVerified);

        bool InitStatusConnection();
    }
}
