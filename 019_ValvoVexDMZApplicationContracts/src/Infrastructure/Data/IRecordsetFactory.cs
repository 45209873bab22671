/*
 * Opens an IRecordset for a parameterised query; needEarlyRecordCount asks for RecordCount up
 * front, and errors return through errorMessage.
 */
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contracts.Infrastructure.Data
{
    public interface IRecordsetFactory
    {
        IRecordset GetRecordset(string query, Dictionary<string, object> parameters, bool needEarlyRecordCount, out string errorMessage, bool allowReadOnly = false);
    }
}
