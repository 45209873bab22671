/*
 * Snapshot of one file transfer, giving node and module, direction, status, error code, user and
 * client IP, timing, byte counts and rate, file and folder location, and agent details. TimeEnded,
 * TotalBytes and IntegrityVerified are nullable, so they can be missing while the other values are
 * always set.
 */
using System;
using ValvoVex.DMZ.Application.Contracts.Common;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.TransferStatus;

namespace ValvoVex.DMZ.WebApi.Models.TransferStatus
{
    public class TransferStatusModel
    {
        public int NodeNum { get; set; }
        public TransferModuleEnum ModuleName { get; set; }
        public TransferDirectionEnum Direction { get; set; }
        public TransferStatusEnum TransferStatus { get; set; }
        public string StatusMessage { get; set; }
        public int ErrorCode { get; set; }

        public int OrgId { get; set; }
        public string UserId { get; set; }
        public string UserLoginName { get; set; }
        public string UserFullName { get; set; }
        public string UserIp { get; set; }

        public DateTime TimeStarted { get; set; }
        /// <summary>
        /// Null when no end time is given.
        /// </summary>
        public DateTime? TimeEnded { get; set; }
        public long CurrentBytes { get; set; }
        /// <summary>
        /// Nullable, unlike CurrentBytes, so the total size can be unknown while progress is still
        /// reported.
        /// </summary>
        public long? TotalBytes { get; set; }
        public long TransferRate { get; set; }

        public string FileId { get; set; }
        public string FileName { get; set; }
        public string FolderId { get; set; }
        public string FolderName { get; set; }
        public string FolderPath { get; set; }
        public FolderTypeEnum FolderType { get; set; }

        public string AgentVersion { get; set; }
        public string AgentBrand { get; set; }

        /// <summary>
        /// Three states: true, false or not given.
        /// </summary>
        public bool? IntegrityVerified { get; set; }
    }
}
