using System;

namespace ValvoVex.DMZ.Application.Contracts.Logs.Enum
{
    /// <summary>
    /// Groups of log actions; the broad ones cover several narrower actions.
    /// </summary>
    [Newtonsoft.Json.JsonConverter(typeof(Common.JoinedNamesEnumConverter))]
    public enum LogActionFilter
    {
        None = 0,
        Default = None,

        FileTransfer,   // Upload + Download

        Administration, // UserMaintenance + Reporting + System

        Upload,         // Upload or its subactions

        Download,       // Download or its subactions

        UserMaintenance,

        ContentScanning //Virus Scanning, etc.
    }

}
