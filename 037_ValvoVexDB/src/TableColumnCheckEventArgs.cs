#region "Imports"
using System;
#endregion

namespace ValvoVex.DB
{
    /// <summary>
    /// Arguments for an event triggered when the engine is checking the table schema
    /// </summary>
    public class TableColumnCheckEventArgs : EventArgs
    {
        /// <summary>
        /// The table being dealt with
        /// </summary>
        public readonly DbSchema.DbTable Table;
        /// <summary>
        /// The column being dealt with
        /// </summary>
        public readonly DbSchema.DbTableColumn Column;

        /// <summary>
        /// Constructor for TableColumnCheckEventArgs
        /// </summary>
        /// <param name="Table">The table being checked</param>
        /// <param name="Column">The column within the Table being checked</param>
        public TableColumnCheckEventArgs(DbSchema.DbTable Table, DbSchema.DbTableColumn Column)
        {
            this.Table = Table;
            // Both references are stored without copying, so handlers see the live table and
            // column objects.
            this.Column = Column;
        }
    }
}
