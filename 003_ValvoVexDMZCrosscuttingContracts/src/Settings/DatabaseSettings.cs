namespace ValvoVex.DMZ.Crosscutting.Contracts.Settings
{
  /// <summary>
  /// DMZ database connection settings.
  /// </summary>
  public class DatabaseSettings
  {
    /// <summary>
    /// The database engine (typically MySql or MS SQL).
    /// </summary>
    public string Engine { get; set; }

    /// <summary>
    /// The database server (server name and optional instance name).
    /// </summary>
    public string Server { get; set; }

    /// <summary>
    /// The database name.
    /// </summary>
    public string Database { get; set; }

    /// <summary>
    /// The database user Id.
    /// </summary>
    public string User { get; set; }

    /// <summary>
    /// The database user password.
    /// </summary>
    public string Password { get; set; }

    /// <summary>
    /// The database connection string template for the primary database and authenticated application connection pool.
    /// </summary>
    public string PrimaryPooledConnectionStringTemplate { get; set; }

    /// <summary>
    /// The database connection string template for the secondary database and authenticated application connection pool.
    /// </summary>
    public string SecondaryPooledConnectionStringTemplate { get; set; }

    /// <summary>
    /// The database connection string template for the tertiary database and authenticated application connection pool.
    /// </summary>
    public string TertiaryPooledConnectionStringTemplate { get; set; }

    /// <summary>
    /// The database connection string template for the pooled database and authenticated read-only connection pool.
    /// </summary>
    public string ReadOnlyPooledConnectionStringTemplate { get; set; }

    /// <summary>
    /// The database connection string template for the database and non-authenticated connection pool.
    /// </summary>
    public string NonPooledConnectionStringTemplate { get; set; }

    /// <summary>
    /// Specifies the database dialect.
    /// </summary>
    public string Dialect { get; set; }

    /// <summary>
    /// The count of database connection retries.
    /// </summary>
    public int RetryCount { get; set; }

    /// <summary>
    /// The pause duration between retries in milliseconds.
    /// </summary>
    public int RetryPauseMilliseconds { get; set; }
  }
}
