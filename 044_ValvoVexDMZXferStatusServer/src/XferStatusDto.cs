/*
 * Extends the Thrift transfer status struct with server-side fields: the tick count of the latest
 * status update, the byte offset a transfer resumed from, and a transfer id. These DTOs are what
 * the server stores as JSON and maps from incoming Thrift data.
 */
using ValvoVex.XferStatusServer.StatusApi;

namespace ValvoVex.DMZ.XferStatusServer
{
    public class XferStatusDto : XferStatusThrift
    {
        /// <summary>
        /// Used when JSON.NET deserializes stored lists and when AutoMapper creates instances.
        /// Properties are filled in afterwards.
        /// </summary>
        public XferStatusDto()
        {
        }

        /// <summary>
        /// The base constructor gets the raw currentBytes, but CurrentBytes is then overwritten to
        /// include the resume offset. For example, currentBytes 500 with resumedAtBytes 1000 stores
        /// 1500. StatusMessage, ErrorCode and TimeEnded start at fixed initial values.
        /// </summary>
        public XferStatusDto(long xferId,
            long latestStatusUpdateTickCount,
            int nodeNum,
            TransferModuleTypeEnum moduleName,
            TransferDirectionEnum direction,
            int orgId,
            string userId,
            string userLoginName,
            string userRealName,
            string userIP,
            long timeStarted,
            long resumedAtBytes,
            long currentBytes,
            long totalBytes,
            string fileId,
            string filename,
            string folderId,
            string folderName,
            string folderPath,
            int folderType,
            long transferRate,
            TransferStatusEnum transferStatus,
            string agentBrand,
            string agentVersion,
            bool integrityVerified)
            : base(nodeNum, moduleName, direction, orgId, userId, userLoginName, userRealName, userIP,
                timeStarted, currentBytes, totalBytes, fileId, filename, folderId, folderName, folderPath, folderType,
                transferRate, transferStatus, agentBrand, agentVersion, integrityVerified)
        {
            LatestStatusUpdateTickCount = latestStatusUpdateTickCount;
            ResumedAtBytes = resumedAtBytes;
            CurrentBytes = currentBytes + resumedAtBytes;

            StatusMessage = string.Empty;
            ErrorCode = 0;
            XferId = xferId;
            TimeEnded = -1;
        }

        #region PROPERTIES

        public long LatestStatusUpdateTickCount { get; set; }

        public long ResumedAtBytes { get; set; }

        public long XferId { get; set; }

        #endregion
    }
}
