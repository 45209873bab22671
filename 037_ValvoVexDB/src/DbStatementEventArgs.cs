#region "Imports"
using System;
#endregion

namespace ValvoVex.DB
{
    /// <summary>
    /// Arguments for an event when a database creation sql statement is executed
    /// </summary>
    public class DbStatementEventArgs : EventArgs
    {
        /// <summary>
        /// Types of Statements
        /// </summary>
        public enum StatementType : int
        {
            /// <summary>
            /// A SELECT or equivalent is a Query
            /// </summary>
            QUERY,

            /// <summary>
            /// Almost any other command is a NonQuery
            /// </summary>
            NONQUERY
        }

        /// <summary>
        /// Table the statement refers to
        /// </summary>
        public readonly string Table;

        /// <summary>
        /// The statement being executed
        /// </summary>
        public readonly string Statement;

        /// <summary>
        /// The type of statement being executed
        /// </summary>
        public readonly StatementType Type;

        /// <summary>
        /// If true, the statement will be executed
        /// </summary>
        public readonly bool Execute;

        /// <summary>
        /// Constructor for DbStatementEventArgs
        /// </summary>
        /// <param name="Table">Table associated with the statement</param>
        /// <param name="Statement">The statement being executed</param>
        /// <param name="Type">The type of statement being executed</param>
        /// <param name="Execute">TRUE if the statement will execute, FALSE if not</param>
        public DbStatementEventArgs(string Table, string Statement, StatementType Type, bool Execute)
        {
            this.Table = Table;
            this.Statement = Statement;
            this.Type = Type;
            // Execute false means the statement is only reported and not run.
            this.Execute = Execute;
        }
    }
}
