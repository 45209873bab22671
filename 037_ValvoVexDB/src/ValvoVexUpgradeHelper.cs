using System.Data;

namespace ValvoVex.DB {
  /// <summary>
  /// Base abstract class for various MICA Upgrade Helper classes. These classes, when written, contain
  /// specific logic needed to successfully update/upgrade a MICA database.
  /// </summary>
    public abstract class ValvoVexUpgradeHelper
    {
        protected IDbConnection connection;

        /// <summary>
        /// Runs before the schema moves from currentSchema to newSchema.
        /// </summary>
        public abstract void RunPreUpdateActions(DbSchema currentSchema, DbSchema newSchema);
        public abstract void RunPostUpdateActions(DbSchema currentSchema, DbSchema newSchema);
        /// <summary>
        /// executeStatements false means a dry run, so subclasses should skip writes.
        /// </summary>
        public ValvoVexUpgradeHelper(IDbConnection connection, bool executeStatements)
        {
            this.connection = connection;
            ExecuteStatements = executeStatements;
        }

        public bool ExecuteStatements { get; protected set; }
    }
}
