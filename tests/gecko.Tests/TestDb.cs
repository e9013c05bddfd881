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

        /// <summary>A fresh database with the given tables (see Tables).</summary>
        public static string NewDb(params string[] tables)
        {
            var cs = NewConnectString();
            Tables(cs, tables);
            return cs;
        }

        /// <summary>Makes the tables by the runtime's own column lists, or by the library's catalogue (Data.DbAll) for a table the runtime does not list.</summary>
        public static void Tables(string cs, params string[] tables)
        {
            foreach (var t in tables)
            {
                var cols = DataLayerSchema.DbTableGetColumnList(t, Sql);
                var err = cols.Length != 0 ? DataLayer.DbTableCreate(t, cols, cs, Sql) : gecko.Lib.Data.Db.DbTableCreate(t, cs);
                if (err.Length != 0) throw new Exception(t + ": " + err);
            }
        }
    }
}
