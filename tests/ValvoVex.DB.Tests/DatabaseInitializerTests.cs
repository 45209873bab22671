using System;
using System.IO;
using MySql.Data.MySqlClient;
using Xunit;

namespace ValvoVex.DB.Tests
{
    // Needs the MariaDB server and the vvdb_test database that setup.sh prepares.
    public class DatabaseInitializerTests
    {
        static readonly string SchemaFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DatabaseSchema.xml");

        static MySqlConnection Open()
        {
            var conn = new MySqlConnection("Server=localhost;Database=vvdb_test;Uid=vvdbtest;Pwd=;SslMode=None;");
            conn.Open();
            return conn;
        }

        static object Scalar(MySqlConnection conn, string sql)
        {
            using (var cmd = new MySqlCommand(sql, conn)) return cmd.ExecuteScalar();
        }

        [Fact]
        public void Populate_CreatesEveryTableOfTheSchema()
        {
            DbSchema schema = DbSchema.LoadFromXMLFile(SchemaFile);
            using (var conn = Open())
            {
                new DatabaseInitializer(conn).Populate(schema);

                long tables = Convert.ToInt64(Scalar(conn, "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA='vvdb_test'"));
                Assert.Equal(schema.Tables.Count, tables);
                Assert.Equal(schema.Version, Convert.ToInt32(Scalar(conn, "SELECT SchemaVersion FROM schema_version")));
            }
        }

        [Fact]
        public void Update_AddsAMissingColumn_AndFindsNothingToChangeAfterwards()
        {
            using (var conn = Open())
            {
                var init = new DatabaseInitializer(conn);
                init.Populate(SchemaFile);
                Scalar(conn, "ALTER TABLE users DROP COLUMN Email");

                DbSchema schema = DbSchema.LoadFromXMLFile(SchemaFile);
                schema.Version++;
                init.Update(schema);

                Assert.Equal(1L, Convert.ToInt64(Scalar(conn, "SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_SCHEMA='vvdb_test' AND TABLE_NAME='users' AND COLUMN_NAME='Email'")));
                // The database now matches the schema, so an update at the same version changes
                // nothing (it throws if it finds a change without a version rise).
                init.Update(schema);
            }
        }

        [Fact]
        public void Update_RefusesToShortenAColumnWhoseDataWouldNotFit_BeforeChangingAnything()
        {
            using (var conn = Open())
            {
                var init = new DatabaseInitializer(conn);
                init.Populate(SchemaFile);
                Scalar(conn, "ALTER TABLE users MODIFY COLUMN RealName varchar(400)");
                Scalar(conn, "INSERT INTO users (Username, RealName) VALUES ('longname', REPEAT('x', 300))");
                Scalar(conn, "ALTER TABLE users DROP COLUMN Email");

                DbSchema schema = DbSchema.LoadFromXMLFile(SchemaFile);
                schema.Version++;
                Assert.Throws<ApplicationException>(() => init.Update(schema));

                Assert.Equal(0L, Convert.ToInt64(Scalar(conn, "SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_SCHEMA='vvdb_test' AND TABLE_NAME='users' AND COLUMN_NAME='Email'")));
            }
        }

        [Fact]
        public void Update_ShortensAColumnWhoseAccentedTextFitsInCharacters()
        {
            using (var conn = Open())
            {
                var init = new DatabaseInitializer(conn);
                init.Populate(SchemaFile);
                Scalar(conn, "ALTER TABLE users MODIFY COLUMN RealName varchar(400) CHARACTER SET utf8");
                Scalar(conn, "INSERT INTO users (Username, RealName) VALUES ('accented', REPEAT('\u00e9', 200))");

                DbSchema schema = DbSchema.LoadFromXMLFile(SchemaFile);
                schema.Version++;
                init.Update(schema);

                Assert.Equal(200L, Convert.ToInt64(Scalar(conn, "SELECT CHAR_LENGTH(RealName) FROM users WHERE Username='accented'")));
            }
        }
    }
}
