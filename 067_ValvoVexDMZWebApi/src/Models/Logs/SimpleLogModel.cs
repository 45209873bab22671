using System;
using System.Web;

namespace ValvoVex.DMZ.WebApi.Models.Logs
{
    /// <summary>
    /// Simple Model for a log.
    /// </summary>
    public class SimpleLogModel
    {
        /// <summary>
        /// Gets or sets the identifier.
        /// </summary>
        public long ID { get; set; }

        /// <summary>
        /// Gets or sets the timestamp of the log.
        /// </summary>
        public DateTime LogTime { get; set; }

        /// <summary>
        /// Gets or sets the associated upload notes.
        /// </summary>
        public string UploadNotes { get; set; }

        /// <summary>
        /// Gets or sets the file name.
        /// </summary>
        public string FileName { get; set; }

        /// <summary>
        /// Gets or sets the file identifier.
        /// </summary>
        public string FileID { get; set; }

        /// <summary>
        /// Gets or sets the file's folder identifier.
        /// </summary>
        public int FolderID { get; set; }

        /// <summary>
        /// Gets or sets the file's folder.
        /// </summary>
        /// <value>
        /// The folder path.
        /// </value>
        public string FolderPath { get; set; }

        /// <summary>
        /// Gets or sets the file's virtual folder identifier.
        /// </summary>
        public int VirtualFolderID { get; set; }

        /// <summary>
        /// Gets or sets the file's virtual folder.
        /// </summary>
        public string VirtualFolderPath { get; set; }

        /// <summary>
        /// Gets or sets the transfer rate.
        /// </summary>
        public double Rate { get; set; }

        /// <summary>
        /// Gets or sets the transfer duration.
        /// </summary>
        public double Duration { get; set; }

        /// <summary>
        /// Gets or sets the transfer size.
        /// </summary>
        public long TransferSize { get; set; }

        /// <summary>
        /// Gets or sets the account name.
        /// </summary>
        public string Username { get; set; }

        /// <summary>
        /// Gets or sets the account's login name.
        /// </summary>
        public string UserLoginName{ get; set; }

        /// <summary>
        /// Gets or sets the account's full name.
        /// </summary>
        public string UserFullName { get; set; }

        /// <summary>
        /// Gets or sets the target identifier.
        /// </summary>
        public string TargetID { get; set; }

        /// <summary>
        /// Gets or sets the target name.
        /// </summary>
        public string TargetName { get; set; }

        /// <summary>
        /// Gets or sets the IP address.
        /// </summary>
        public string IPAddress { get; set; }

        /// <summary>
        /// Gets or sets the action.
        /// </summary>
        public string Action { get; set; }

        /// <summary>
        /// Gets or sets the software brand of the user agent.
        /// </summary>
        public string AgentBrand { get; set; }

        /// <summary>
        /// Gets or sets the software brand's version of the user agent.
        /// </summary>
        public string AgentVersion { get; set; }

        /// <summary>
        /// Gets or sets the log message.
        /// </summary>
        public string Message { get; set; }

        /// <summary>
        /// Gets or sets the integer value of the error code that is used by logic for certain messages.
        /// </summary>
        public int ErrorCode { get; set; }

        /// <summary>
        /// Gets or sets the organization identifier.
        /// </summary>
        public int OrgID { get; set; }
    }
}
