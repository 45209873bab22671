using System;

namespace ValvoVex.DMZ.Application.Contracts.Infrastructure.Data
{
    /// <summary>
    /// One open database connection: formats names and values for its SQL dialect, runs queries and
    /// opens recordsets.
    /// </summary>
    public interface IDataConnection : IQueryFormatter, IQueryExecuter, IRecordsetFactory, IDisposable
    {
    }
}
