/*
 * Builds a database connection from DatabaseSettings by copying each setting into a string
 * dictionary under fixed keys such as "Engine", "OptionA" and "RetryCount", then opens it.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;

namespace ValvoVex.DMZ.Core.Data
{
    public class DbConnFactory : IDataConnectionFactory
    {
        private readonly DatabaseSettings _settings;

        public DbConnFactory(DatabaseSettings settings)
        {
            _settings = settings;
        }

        public IDataConnection GetConnection()
        {
            // Numeric retry settings are turned into strings because the dictionary only holds
            // string values.
            DbConn dbConn = new DbConn(new SILDictionary<string, string>(string.Empty)
            {
                    {"Engine", _settings.Engine},
                    {"Server", _settings.Server},
                    {"Database", _settings.Database},
                    {"User", _settings.User},
                    {"Password", _settings.Password},
                    {"OptionA", _settings.PrimaryPooledConnectionStringTemplate},
                    {"OptionB", _settings.SecondaryPooledConnectionStringTemplate},
                    {"OptionC", _settings.TertiaryPooledConnectionStringTemplate},
                    {"OptionN", _settings.NonPooledConnectionStringTemplate},
                    {"RetryCount", _settings.RetryCount.ToString()},
                    {"RetryPause", _settings.RetryPauseMilliseconds.ToString()}
            });

            // Connect runs before returning, so callers receive a connection that is already open
            // and any failure to connect surfaces here.
            dbConn.Connect();
            return dbConn;
        }
    }
}
