/*
 * Holds the location of one encrypted database value: its table, the id column name/value pairs
 * that select its row, and the encrypted column's name.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.KeyManagementService.State
{
    public class EncryptedDatabaseFieldTableRow
    {
        public SqlTable TableName { get; set; }
        public List<KeyValuePair<string, object>> IdColumnValues { get; set; }
        public string EncryptedColumn { get; set; }
    }
}
