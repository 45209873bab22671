using System;
using System.Collections.Generic;
using System.Data;

namespace ValvoVex.DB
{
    /// <summary>
    /// The engine-specific work behind DatabaseInitializer and DatabaseChecker (see
    /// DatabaseInitializerWorker for the shared base).
    /// </summary>
    public interface IDatabaseInitializerWorker
    {
        Dictionary<string, Object> Options { get; }
        DatabaseType DatabaseType { get; }
        bool DoExecuteStatements { get; set; }

        void SetDbConnection(IDbConnection dbconnection);

        event EventHandler<DbStatementEventArgs> DbStatementEvent;
        event EventHandler<DbStatementEventArgs> DbStatementCompleteEvent;

        void RunPrePopulateActions(DbSchema schema);
        void RunPreUpdateActions(DbSchema schema);
        void RunPostPopulateActions(DbSchema schema);
        void RunPostUpdateActions(DbSchema schema);

        DbSchema GetSchemaFromConnection();
        IDataReader GetRecordsExceedingDataLength(DbSchema.DbTable table, DbSchema.DbTableColumn column, int maxlen);
        bool AnyRecordsExceedDataLength(DbSchema.DbTable table, DbSchema.DbTableColumn column, int maxlen);
        bool TruncateColumnData(DbSchema.DbTable table, DbSchema.DbTableColumn column, string recordid, string columnvalue, int maxlen);
        void ApplySchemaVersion(DbSchema schema);
        void DropTable(string tablename, bool ifExists);
        void ClearTable(string tablename);
        void CreateTable(DbSchema.DbTable table);
        bool UpdateTable(DbSchema.DbTable oldtable, DbSchema.DbTable newtable);
        void DropTableElements(DbSchema.DbTable table, ICollection<DbSchema.DbTableElement> elements);
        long CountTableRows(DbSchema.DbTable table, bool fast = false);
        long GetDatabaseSize();
        int RunSqlScript(string statements);
    }
}
