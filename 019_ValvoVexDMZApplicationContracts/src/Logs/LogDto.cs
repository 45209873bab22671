/*
 * Flat record of one logged action: its time, action and message, the user, target, file and
 * folder it touched, transfer size, duration and rate, client agent and interface, certificate,
 * scanner and error code, and Parm1 to Parm4 as plain strings. It holds no logic, and
 * LogDetailsResult wraps it.
 */
using System;

namespace ValvoVex.DMZ.Application.Contracts.Logs
{
    public class LogDto
    {
        public DateTime LogTime { get; set; }
        public string Action { get; set; }
        public string AgentBrand { get; set; }
        public string AgentVersion { get; set; }
        public string DLPMetadata { get; set; }
        public int WebFarmNode { get; set; }
        public int VirtualFolderID { get; set; }
        public string VirtualFolderPath { get; set; }
        public Certificate Certificate { get; set; }
        public string ContentScannerName { get; set; }
        public string InterfaceType { get; set; }
        public long TransferSize { get; set; }
        public string Username { get; set; }
        public string UserLoginName { get; set; }
        public string UserFullName { get; set; }
        public string TargetID { get; set; }
        public string TargetName { get; set; }
        public string FileName { get; set; }
        public string FileID { get; set; }
        /// <summary>
        /// FolderID and VirtualFolderID are ints, while FileID and TargetID are strings.
        /// </summary>
        public int FolderID { get; set; }
        public string FolderPath { get; set; }
        public double Duration { get; set; }
        public string Parm1 { get; set; }
        public string Parm2 { get; set; }
        public string Parm3 { get; set; }
        public string Parm4 { get; set; }
        public string Message { get; set; }
        public int ErrorCode { get; set; }
        public string UploadNotes { get; set; }
        public double Rate { get; set; }
        public string IPAddress { get; set; }
        /// <summary>
        /// An Int64, matching the long Id of LogRequest.
        /// </summary>
        public Int64 ID { get; set; }
        public int OrgID { get; set; }
    }
}
