/*
 * Flat record of one file transfer: who ran it, which node and module, direction and status,
 * timing, byte progress, and the file and folder involved.
 */
using System;
using ValvoVex.DMZ.Application.Contracts.Common;
using ValvoVex.DMZ.Application.Contracts.Folders;

namespace ValvoVex.DMZ.Application.Contracts.TransferStatus;

public class TransferStatusDto
{
    public int NodeNum { get; set; }
    public TransferModuleEnum ModuleName { get; set; }
    public TransferDirectionEnum Direction { get; set; }
    public TransferStatusEnum TransferStatus { get; set; }
    public string StatusMessage { get; set; }
    public int ErrorCode { get; set; }
    public int OrgId { get; set; }
    /// <summary>
    /// User, file and folder ids are strings, while NodeNum and OrgId are integers.
    /// </summary>
    public string UserId { get; set; }
    public string UserLoginName { get; set; }
    public string UserFullName { get; set; }
    public string UserIp { get; set; }
    public DateTime TimeStarted { get; set; }
    public DateTime? TimeEnded { get; set; }
    public long CurrentBytes { get; set; }
    /// <summary>
    /// TotalBytes is nullable while CurrentBytes is not, so progress as a fraction can only be
    /// computed when TotalBytes has a value.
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
    public bool IntegrityVerified { get; set; }
}
