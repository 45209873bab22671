using System.Data.SqlClient;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;
using System.Windows.Forms;
using ValvoVex.DB;
using ValvoVex.DMZ.Core;
using MySql.Data.MySqlClient;

namespace MyToMS
{
    /// <summary>
    /// SQL type to connect to
    /// </summary>
    public enum SQLDBToConnectToType
    {
        /// <summary>
        /// Master database
        /// </summary>
        MASTER_DB,
        /// <summary>
        /// Application database
        /// </summary>
        APPLICATION_DB
    }

    /// <summary>
    /// SQL auth modes
    /// </summary>
    public enum SQLAuthMode
    {
        /// <summary>
        /// Server authentication
        /// </summary>
        Server,
        /// <summary>
        /// Windows authentication
        /// </summary>
        Windows,

        // Other names the callers use for the same two modes: SQL Server logins, Windows logins.
        SQL = Server, SQLAUTH = Server, Mixed = Server,
        WINAUTH = Windows, Integrated = Windows
    }

    /// <summary>
    /// SQL dialect types
    /// </summary>
    public enum DBDialectType
    {
        /// <summary>
        /// Default dialect
        /// </summary>
        Default,
        /// <summary>
        /// Azure SQL dialect
        /// </summary>
        AzureSQL
    }

    /// <summary>
    /// Conversion stages
    /// </summary>
    // NOTE: The indexes/odering of these stages is important, do not edit this enum!
    public enum ConvertStage
    {
        /// <summary>
        /// Start stage
        /// </summary>
        Start = 0,
        /// <summary>
        /// Stop services stage
        /// </summary>
        StopSvcs = 1,
        /// <summary>
        /// Create database stage
        /// </summary>
        Create = 2,
        /// <summary>
        /// Data copy stage
        /// </summary>
        Copy = 3,
        /// <summary>
        /// Setup verification stage
        /// </summary>
        Verify = 4,
        /// <summary>
        /// Registry update stage
        /// </summary>
        Registry = 5,
        /// <summary>
        /// Start services stage
        /// </summary>
        StartSvcs = 6,
        /// <summary>
        /// Conversion Complete
        /// </summary>
        Complete = 7
    }
}
