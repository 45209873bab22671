namespace ValvoVex.DMZ.Contracts
{
    /// <summary>
    /// The interface a caller signs on through, as machine.aspx numbers it (1 the web and API
    /// clients, 2 FTP, 3 the file transfer servers, 4 the registration wizard).
    /// </summary>
    public enum eInterfaceType
    {
        WebUI = 1,
        FTP = 2,
        FileTransferClient = 3,
        RegWiz = 4
    }
}
