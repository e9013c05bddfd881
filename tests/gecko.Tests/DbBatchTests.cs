/*
 * Runs the gecko.DbBatch service in a separate AppDomain whose configuration file the test writes.
 * Before that, it fills a NEST database from SQL scripts and creates empty gecko tables. Three
 * config entries cover a full connection, one without the gecko connection, and a file that does
 * not exist. The service's event log goes to files, which the test joins and searches for the
 * expected messages. Last, it checks the rows the sync wrote into the gecko database.
 */
using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using gecko.runtime;
using Xunit;

namespace gecko.Tests
{
    /// <summary>
    /// The service as mono-service runs it: its own App.config settings (written to a config file
    /// of a separate AppDomain), OnStart, then two ticks of its timer handler inside the pTime window,
    /// of which only the first runs the daily sync.
    /// </summary>
    public class DbBatchTests
    {
        public class Service : gecko.DbBatch.DbBatch
        {
            public void Run() { OnStart(new string[0]); OnTimedEventMain(null, null); OnTimedEventMain(null, null); OnStop(); }
        }

        /// <summary>
        /// Derives from MarshalByRefObject so that CreateInstanceAndUnwrap yields a proxy, and Run
        /// executes inside the service domain, where the written file is the application
        /// configuration.
        /// </summary>
        public class Runner : MarshalByRefObject
        {
            public void Run() { new Service().Run(); }
        }

        /// <summary>
        /// Walks up from the test assembly folder until rel exists below a directory, so scripts
        /// are found from any build output depth. If no ancestor has it, GetDirectoryName ends at
        /// null and Path.Combine throws.
        /// </summary>
        static string Repo(string rel)
        {
            var d = Path.GetDirectoryName(typeof(DbBatchTests).Assembly.Location);
            while (!File.Exists(Path.Combine(d, rel))) d = Path.GetDirectoryName(d);
            return Path.Combine(d, rel);
        }

        static void RunScript(string cs, string file)
        {
            // Splits the script on lines holding only GO, a batch separator that is not itself
            // T-SQL, and runs each non-empty batch on its own.
            foreach (var b in Regex.Split(File.ReadAllText(Repo(file)), @"^GO\s*$", RegexOptions.Multiline))
                if (b.Trim().Length > 0) TestDb.Exec(cs, b);
        }

        static string GeckoConfig(string dir, string name, string gecko, string nest)
        {
            var f = Path.Combine(dir, name);
            // A null gecko omits the SYSTEM pConnect entry, which connection 2 relies on.
            File.WriteAllText(f, "<gecko>" + (gecko == null ? "" : "<SYSTEM><id>pConnect</id><value>" + gecko + "</value></SYSTEM>") +
                "<BAKO><id>pConnectNEST</id><value>" + nest + "</value></BAKO></gecko>");
            return f;
        }

        [Fact]
        public void DailyNestSyncOfTwoDatabasesLogsEachConnection()
        {
            var dir = Path.Combine(Path.GetTempPath(), "dbbatch" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            var nest = TestDb.NewConnectString();
            RunScript(nest, "stubs/Nest/Nest.sql");
            RunScript(nest, "stubs/Nest/Sample.sql");
            var geckoDb = TestDb.NewConnectString();
            foreach (var t in new[] { "Mandant", "Adresse", "AdrKontakt", "Parzelle", "Besitzer", "ParzRechte", "MyInternCode", "v_land", "v_gemeinde", "Import", "PenAdr", "PendenzAdr" })
                Assert.Equal("", gecko.Lib.Data.Db.DbTableCreate(t, geckoDb));
            TestDb.Exec(geckoDb, "INSERT INTO Mandant (ID, MODUL) VALUES ('SYSTEM', 'PEKO')");
            TestDb.Exec(geckoDb, "INSERT INTO Mandant (ID, MODUL) VALUES ('SYSTEM', 'BAKO')");

            var config = Path.Combine(dir, "gecko.DbBatch.exe.config");
            // pTime is the current minute, so the ticks fall in the run window. pConfigFile_3
            // names a file that is never written.
            File.WriteAllText(config, "<configuration><appSettings>" +
                "<add key='pAppID' value='nest'/><add key='pMaxConnect' value='3'/>" +
                "<add key='pTime' value='" + DateTime.Now.ToString("HH:mm") + "'/>" +
                "<add key='pConfigFile_1' value='" + GeckoConfig(dir, "1.xml", geckoDb, nest) + "'/>" +
                "<add key='pConfigFile_2' value='" + GeckoConfig(dir, "2.xml", null, nest) + "'/>" +
                "<add key='pConfigFile_3' value='" + Path.Combine(dir, "missing.xml") + "'/>" +
                "</appSettings></configuration>");
            // Mono's local event log type stores entries as files under this folder, which is read
            // back below.
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" + Path.Combine(dir, "log"));
            var domain = AppDomain.CreateDomain("service", null, new AppDomainSetup { ApplicationBase = Path.GetDirectoryName(typeof(DbBatchTests).Assembly.Location), ConfigurationFile = config });
            try
            {
                ((Runner)domain.CreateInstanceAndUnwrap(typeof(Runner).Assembly.FullName, typeof(Runner).FullName)).Run();
            }
            finally
            {
                // Unloading in finally releases the domain even when Run throws.
                AppDomain.Unload(domain);
            }
            // Sorting by file name gives the joined log a fixed order.
            var log = string.Join("\n", Directory.GetFiles(Path.Combine(dir, "log"), "*", SearchOption.AllDirectories).OrderBy(f => f).Select(File.ReadAllText));
            Assert.Contains("Service gestartet.", log);
            Assert.Contains("ID Fremdapplikation: NEST", log);
            Assert.Contains("missing.xml: No Permission or File not found.", log);
            Assert.Contains("Verarbeitung Verbindung_1 beendet.", log);
            Assert.Contains("Verarbeitung Verbindung_2: Connection to gecko DB not defined.", log);
            Assert.Contains("ConfigFile_3 not defined.", log);
            Assert.Single(Regex.Matches(log, "Verbindungen gestartet"));
            // The gecko tables started empty and only connection 1 names this database, so these
            // rows were written by its sync.
            Assert.Equal(2, DataLayer.GetData("SELECT ID FROM Adresse", null, geckoDb, TestDb.Sql, "", null).Rows.Count);
            Assert.Equal(1, DataLayer.GetData("SELECT ID FROM Besitzer WHERE ID='123'", null, geckoDb, TestDb.Sql, "", null).Rows.Count);
        }
    }
}
