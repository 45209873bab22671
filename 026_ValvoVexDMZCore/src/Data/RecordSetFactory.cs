/*
 * Chooses how a query's results are loaded. When the caller needs the record count up front, the
 * query is read into a DataSet, which loads all rows before returning. Otherwise it is read
 * through a data reader that supplies rows as they are read. Both paths pass the executer's error
 * message out to the caller unchanged.
 */
using System.Collections.Generic;
using System.Data;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;

namespace ValvoVex.DMZ.Core.Data
{
    public class RecordSetFactory : IRecordsetFactory
    {
        private readonly IQueryExecuter _connection;
        public RecordSetFactory(IQueryExecuter connection)
        {
            _connection = connection;
        }

        public IRecordset GetRecordset(string query, Dictionary<string, object> parameters, bool needEarlyRecordCount, out string errorMessage, bool allowReadOnly = false)
        {
            // A DataSet holds every row once loaded, so its count is known immediately; a data
            // reader only knows how many rows there are after reading them all.
            return needEarlyRecordCount
                ? GetDataSetRecordSet(query, parameters, out errorMessage, allowReadOnly)
                : GetDataReaderRecordSet(query, parameters, out errorMessage, allowReadOnly);
        }

        private IRecordset GetDataSetRecordSet(string query, Dictionary<string, object> parameters, out string errorMessage, bool allowReadOnly)
        {
            DataSet ds = _connection.GetDataSet(query, parameters, out errorMessage, allowReadOnly);
            return new DataSetRecordSet(query, ds);
        }

        private IRecordset GetDataReaderRecordSet(string query, Dictionary<string, object> parameters, out string errorMessage, bool allowReadOnly)
        {
            IDataReader dr = _connection.GetDataReader(query, parameters, out errorMessage, allowReadOnly);
            return new DataReaderRecordSet(query, dr, true);
        }
    }
}
