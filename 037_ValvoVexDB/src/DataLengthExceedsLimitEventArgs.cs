#region "Imports"
using System;
using System.Collections.Generic;
#endregion

namespace ValvoVex.DB
{
    /// <summary>
    /// Arguments for event when data from the database's column value is greater than the limit defined in the schema
    /// </summary>
    public class DataLengthExceedsLimitEventArgs : EventArgs
    {
        /// <summary>
        /// Table with data violation
        /// </summary>
        public readonly DbSchema.DbTable Table;
        /// <summary>
        /// Column with data violatoining
        /// </summary>
        public readonly DbSchema.DbTableColumn Column;
        /// <summary>
        /// The clipped data for the value
        /// </summary>
        public readonly string Data;

        /// <summary>
        /// The record set context of this exceeded limit value
        /// </summary>
        public readonly List<KeyValuePair<string, string>> Record;

        /// <summary>
        /// DataLengthExceedsLimit constructor for arguments
        /// </summary>
        /// <param name="Table">The DbTable object associated with this argument event</param>
        /// <param name="Column">The column for the length violation</param>
        /// <param name="Data">The data in the value that was clipped</param>
        /// <param name="Record">The record set context of this exceeded limit value</param>
        public DataLengthExceedsLimitEventArgs(DbSchema.DbTable Table, DbSchema.DbTableColumn Column, string Data, List<KeyValuePair<string, string>> Record)
        {
            this.Table = Table;
            this.Column = Column;
            // Data holds the clipped value; Record holds the other fields of the row as name and
            // value pairs.
            this.Data = Data;
            // The list is stored by reference, so changes made by a handler are visible to the
            // code that raised the event.
            this.Record = Record;
        }
    }
}
