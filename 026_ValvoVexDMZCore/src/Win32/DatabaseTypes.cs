namespace ValvoVex.DMZ.Core.Win32
{
    /// <summary>
    /// Database engines a node can use.
    /// </summary>
    public enum DBEngineType
    {
        MySQL,
        SQLServer
    }

    /// <summary>
    /// Kinds of SQL Server database.
    /// </summary>
    public enum DBDialectType
    {
        Default,
        AzureSQL
    }

    /// <summary>
    /// How the product signs in to SQL Server.
    /// </summary>
    public enum SQLServerAuthType
    {
        Server,
        Windows
    }
}
