/*
 * Records a database value that failed, by its table and encrypted column, plus the id column
 * name-value pairs that locate its row.
 */
using System;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contracts.KeyManagement
{
    public class FailedEncryptedField : FailedEncryptedData
    {
        public String TableName { get; set; }
        public List<KeyValuePair<String, Object>> IdColumnValues { get; set; }
        public String EncryptedColumn { get; set; }
    }
}
