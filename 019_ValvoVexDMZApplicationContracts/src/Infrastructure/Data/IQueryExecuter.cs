/*
 * Runs parameterised SQL three ways: into a DataSet, as a streaming IDataReader, or as a command
 * that reports success. Error text comes back through an out string. allowReadOnly defaults to
 * false on the two read methods.
 */
using System.Collections.Generic;
using System.Data;

namespace ValvoVex.DMZ.Application.Contracts.Infrastructure.Data
{
    public interface IQueryExecuter
    {
        DataSet GetDataSet(string query, Dictionary<string, object> parameters, out string errorMessage, bool allowReadOnly = false);

        IDataReader GetDataReader(string query, Dictionary<string, object> parameters, out string errorMessage, bool allowReadOnly = false);

        bool ExecuteQuery(string query, Dictionary<string, object> parameters, out string errorMessage);
    }
}
