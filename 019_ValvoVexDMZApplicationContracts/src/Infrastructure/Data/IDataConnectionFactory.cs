/*
 * Supplies database connections as IDataConnection objects through GetConnection.
 */
using System.Data.Common;

namespace ValvoVex.DMZ.Application.Contracts.Infrastructure.Data
{
    public interface IDataConnectionFactory
    {
        IDataConnection GetConnection();
    }
}
