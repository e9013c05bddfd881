using System;
using gecko.runtime;

namespace gecko.Tests
{
    /// <summary>A fresh database on the SQL Server stand-in (port from GECKO_SQL_PORT) for each test.</summary>
    public static class TestDb
    {
        public const DataLayer.ProviderType Sql = DataLayer.ProviderType.SqlServer;

        public static string NewConnectString()
        {
            var port = Environment.GetEnvironmentVariable("GECKO_SQL_PORT");
            if (string.IsNullOrEmpty(port)) port = "14333";
            return "Provider=SQLOLEDB;Data Source=127.0.0.1," + port + ";Initial Catalog=t" + Guid.NewGuid().ToString("N") + ";User ID=sa;Password=x";
        }

        public static void Exec(string cs, string sql)
        {
            var r = DataLayer.ExecuteSqlCommand(sql, cs, Sql);
            if (r.ErrorMessage.Length != 0) throw new Exception(r.ErrorMessage + " / " + sql);
        }

        /// <summary>A fresh database with the given tables, made by the runtime's own column lists.</summary>
        public static string NewDb(params string[] tables)
        {
            var cs = NewConnectString();
            foreach (var t in tables)
            {
                var err = DataLayer.DbTableCreate(t, DataLayerSchema.DbTableGetColumnList(t, Sql), cs, Sql);
                if (err.Length != 0) throw new Exception(t + ": " + err);
            }
            return cs;
        }
    }
}
