namespace ValvoVex.DB
{
    /// <summary>
    /// The database engine behind a connection. The names are also the engine names a schema
    /// script's fileref may carry (matched ignoring case).
    /// </summary>
    public enum DatabaseType
    {
        Unknown,
        MySql,
        SqlServer
    }
}
