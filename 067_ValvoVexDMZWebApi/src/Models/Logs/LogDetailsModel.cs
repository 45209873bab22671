using Newtonsoft.Json;
using System;
using System.Web;
using ValvoVex.DMZ.Application.Contracts.Logs;

namespace ValvoVex.DMZ.WebApi.Models.Logs
{
    /// <summary>
    /// Model for a log that represent additional log information.
    /// </summary>
    public class LogDetailsModel : SimpleLogModel
    {
        /// <summary>
        /// Gets or sets the Metadata associated with DLP activity.
        /// </summary>
        public string DLPMetadata { get; set; }

        /// <summary>
        /// Gets or sets the WebFarm Node ID.
        /// </summary>
        public int WebFarmNode { get; set; }

        /// <summary>
        /// Gets or sets the Certificate object description.
        /// </summary>
        public Certificate Certificate { get; set; }

        /// <summary>
        /// Gets or sets the name of the DLP Push Scanner.
        /// </summary>
        public string ContentScannerName { get; set; }

        /// <summary>
        /// Gets or sets the Interface Type for this action (SFTP/FTP[S]/SCP/WebDAV/HTTP(S) UI/HTTP(S) API)
        /// </summary>
        public string InterfaceType { get; set; }

        /// <summary>
        /// Gets or sets the Parm1.
        /// </summary>
        public string Parm1 { get; set; }

        /// <summary>
        /// Gets or sets the Parm2.
        /// </summary>
        public string Parm2 { get; set; }

        /// <summary>
        /// Gets or sets the Parm3.
        /// </summary>
        public string Parm3 { get; set; }

        /// <summary>
        /// Gets or sets the Parm4.
        /// </summary>
        public string Parm4 { get; set; }
    }
}
