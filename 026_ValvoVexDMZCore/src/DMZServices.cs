namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// Use this enum to refer to services installed by ValvoVex DMZ
    /// </summary>
    public enum DMZServices
    {
        /// <summary>
        /// Refers to <c>ValvoVex.DMZ:KeyManagementService</c>
        /// </summary>
        ValvoVexKeyManagementService,

        /// <summary>
        /// Refers to <c>ValvoVex.DMZ:HA</c>
        /// </summary>
        ValvoVexDMZHA,

        /// <summary>
        /// Refers to <c>ValvoVex.DMZ:DMZHelper</c>
        /// </summary>
        ValvoVexDMZHelper,

        /// <summary>
        /// Refers to <c>ValvoVex.DMZ:SysStat</c>
        /// </summary>
        ValvoVexSysStat,

        /// <summary>
        /// Refers to <c>ValvoVex.DMZ:MIMobile</c>
        /// </summary>
        MIMobile,

        /// <summary>
        /// Refers to <c>ValvoVex.DMZ:SSH</c>
        /// </summary>
        ValvoVexDMZSSH,

        /// <summary>
        /// Refers to <c>ValvoVex.DMZ:FTP</c>
        /// </summary>
        ValvoVexDMZFTP,

        /// <summary>
        /// Refers to <c>W3SVC</c>, which is the default IIS
        /// </summary>
        W3SVC,

        /// <summary>
        /// Refers to <c>MySQL</c>, which is the default MySQL for ValvoVex DMZ
        /// </summary>
        MySQL,

        /// <summary>
        /// Refers to <c>ValvoVex.DMZ:DataXferStatusService</c>
        /// </summary>
        XferStatusService,

        /// <summary>
        /// Refers to the GatewayTunnelService
        /// </summary>
        GatewayTunnelService,

        /// <summary>
        /// The Windows Task Scheduler service.
        /// </summary>
        Schedule,

        // Other names that callers use for the same services.
        KeyManagement = ValvoVexKeyManagementService,
        HA = ValvoVexDMZHA,
        DMZHAService = ValvoVexDMZHA,
        Helper = ValvoVexDMZHelper,
        MIDMZCLEANUP = ValvoVexDMZHelper,
        SysStat = ValvoVexSysStat,
        INETMON = ValvoVexSysStat,
        SSH = ValvoVexDMZSSH,
        FTP = ValvoVexDMZFTP,
        IIS = W3SVC,
        WebService = W3SVC,
        FASTWEB = W3SVC,
        XferStatusServer = XferStatusService,
        XFERCTL = XferStatusService,
        Gateway = GatewayTunnelService,
        Sftp_Gateway = GatewayTunnelService,
        SCHED = Schedule
    }
}
