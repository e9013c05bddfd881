/*
 * Exercises the gecko.runtime data layer on databases from TestDb. Each test gets a connection
 * string from NewDb, NewConnectString or Tables, seeds rows with Exec, and then checks DataLayer,
 * DataLayerSchema, DataLayerSqlClient, UpdateDB and DataLayerViews through the tables, values,
 * messages and error strings they return. Sql is the provider type taken from the static TestDb
 * import. Most checks go through plain SELECTs with DataLayer itself, so one test covers both the
 * write path and the read path.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.IO;
using System.Threading;
using gecko.runtime;
using Xunit;
using static gecko.Tests.TestDb;

namespace gecko.Tests
{
    /// <summary>gecko.runtime DataLayer, DataLayerSchema, DataLayerSqlClient, UpdateDB and views against the SQL Server stand-in.</summary>
    public class DataLayerTests
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so this runs before every one, and any
        /// culture-dependent formatting or parsing in DataLayer sees de-CH.
        /// </summary>
        public DataLayerTests()
        {
            Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture("de-CH");
        }

        /// <summary>
        /// Fails the test unless the table has exactly one row. A filter that lets through extra
        /// rows then shows up here, not as a wrong value taken from Rows[0].
        /// </summary>
        static DataRow One(DataTable t)
        {
            Assert.Equal(1, t.Rows.Count);
            return t.Rows[0];
        }

        static DataColumn[] Key(string col, string val) =>
            DataLayer.CollectKeyColumns(new List<DataLayer.GetDataColumnResult> { DataLayer.GetDataColumn(col, val) });

        [Fact]
        public void ProviderDetectionConnectionCheckAndStringParts()
        {
            // The TestDb string must be detected as SQL Server. The other strings check detection
            // from an OLE DB provider name, an .XML file path and an Oracle provider.
            var cs = NewConnectString();
            Assert.Equal(DataLayer.ProviderType.SqlServer, DataLayer.GetProviderType(cs));
            Assert.Equal(DataLayer.ProviderType.OleDB, DataLayer.GetProviderType("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=a.mdb"));
            Assert.Equal(DataLayer.ProviderType.XmlFile, DataLayer.GetProviderType("c:\\daten\\db.XML"));
            Assert.Equal(DataLayer.ProviderType.Oracle, DataLayer.GetProviderType("Provider=OraOLEDB.Oracle;Data Source=x"));
            // An empty result means the connection check passed.
            Assert.Equal("", DataLayer.CheckConnectString(cs, DataLayer.ProviderType.None));
            Assert.StartsWith("t", DataLayer.GetInitialCatalog(cs));

            // Port 1 on the local host with a one-second timeout makes the connection fail
            // quickly. The asserts then require that the error text contains neither the password
            // nor the User ID part.
            var wrong = "Provider=SQLOLEDB;Data Source=127.0.0.1,1;Initial Catalog=x;Connect Timeout=1;User ID=sa;Password=geheim";
            var err = DataLayer.CheckConnectString(wrong, Sql);
            Assert.NotEqual("", err);
            Assert.DoesNotContain("geheim", err);
            Assert.DoesNotContain("User ID", err);
            // These pin down both outcomes: a string with Password and User ID parts gives "Data
            // Source=s;", and one without them gives an empty string.
            Assert.Equal("Data Source=s;", DataLayerSqlClient.RemovePartString("Data Source=s;Password=p;User ID=u"));
            Assert.Equal("", DataLayerSqlClient.RemovePartString("Data Source=s"));
            // AdjustProvider1 drops the Provider part wherever it stands. When that part comes
            // last, the semicolon before it stays.
            Assert.Equal("Data Source=s;User ID=u", DataLayerSqlClient.AdjustProvider1("Provider=SQLOLEDB;Data Source=s;User ID=u"));
            Assert.Equal("Data Source=s;", DataLayerSqlClient.AdjustProvider1("Data Source=s;Provider=SQLOLEDB"));
            Assert.Equal("Verbindungsparameter nicht definiert.", DataLayer.CheckConnectString("", Sql));
        }

        [Fact]
        public void ReadsRowsValuesAndLogsErrors()
        {
            var cs = NewDb("Tarif");
            Exec(cs, "INSERT INTO Tarif (ID, BEZ, LC) VALUES ('CH', 'Schweiz', 'N')");
            Exec(cs, "INSERT INTO Tarif (ID, BEZ, LC) VALUES ('DE', 'Deutschland', 'N')");
            const string sql = "SELECT ID,BEZ FROM Tarif WHERE ID=@ID";
            var dt = DataLayer.GetData(sql, Key("ID", "CH"), cs, Sql);
            Assert.Equal("Schweiz", One(dt)["BEZ"]);
            Assert.Equal("Deutschland", DataLayer.GetDataRow(sql, Key("ID", "DE"), cs, Sql)["BEZ"]);
            Assert.Null(DataLayer.GetDataRow("SELECT ID FROM Tarif", null, cs, Sql)); // exactMatch with 2 rows
            Assert.Equal("Deutschland", DataLayer.GetSingleStringValue("SELECT BEZ FROM Tarif WHERE ID=@ID", Key("ID", "DE"), cs, Sql));
            // GetValue takes table and column names instead of SQL and returns the matching values
            // as a sequence.
            Assert.Equal(new[] { "Schweiz" }, DataLayer.GetValue("Tarif", "BEZ", new List<DataLayer.GetDataColumnResult> { DataLayer.GetDataColumn("ID", "CH") }, cs, Sql));
            Assert.Equal(2, DataLayer.GetGenericList("SELECT BEZ FROM Tarif", null, cs, Sql).Count);

            Exec(cs, "INSERT INTO Tarif (ID, BEZ, LC) VALUES ('41', 'Nummer', 'N')");
            Exec(cs, "INSERT INTO Tarif (ID, BEZ, LC) VALUES ('9', 'Nummer', 'N')"); // text order puts 9 first
            // With the IDs CH, DE, 41 and 9 present, the expected 000042 is the largest numeric ID
            // plus one, padded to six digits. The text IDs play no part, and 9 does not count as
            // the largest. Passing 0 as the last argument gives 42 unpadded.
            Assert.Equal("000042", DataLayer.GetNewID("Tarif", "ID", cs, Sql));
            Assert.Equal("42", DataLayer.GetNewID("Tarif", "ID", cs, Sql, 0));

            // A failing query makes GetData return null instead of throwing. The error, with the
            // table name, ends up in GeckoErrLog.xml in the current directory.
            var log = Path.Combine(Environment.CurrentDirectory, "GeckoErrLog.xml");
            Assert.Null(DataLayer.GetData("SELECT ID FROM NoSuchTable", null, cs, Sql));
            Assert.Contains("NoSuchTable", File.ReadAllText(log));
        }

        [Fact]
        public void UpsertsWithAuditColumnsAndDeletes()
        {
            var cs = NewDb("Tarif");
            var k = new[] { "ID" };
            // Row CH does not exist yet, so UpdateRow inserts it. Reading it back shows the audit
            // columns filled: MDATUM as today in dd.MM.yyyy, BENUTZER from the user argument, and
            // LC as N.
            var r = DataLayer.UpdateRow("Tarif", k, new[] { "CH" }, new[] { "BEZ" }, new[] { "Schweiz" }, "u", cs, Sql);
            Assert.Equal("", r.ErrorMessage);
            var row = DataLayer.GetDataRow("SELECT * FROM Tarif WHERE ID=@ID", Key("ID", "CH"), cs, Sql);
            Assert.Equal(DateTime.Today.ToString("dd.MM.yyyy"), row["MDATUM"]);
            Assert.Equal("u", row["BENUTZER"]);
            Assert.Equal("N", row["LC"]);
            Assert.True(DataLayer.RowIsAdded("Tarif", k, new[] { "CH" }, cs, Sql));
            Assert.False(DataLayer.RowIsAdded("Tarif", k, new[] { "FR" }, cs, Sql));

            // A second call on the same key updates instead of inserting and reports the count in
            // MessageOK ("1 Zeile(n) betroffen.", one row affected).
            r = DataLayer.UpdateRow("Tarif", k, new[] { "CH" }, new[] { "BEZ" }, new[] { "Suisse" }, "u", cs, Sql);
            Assert.Equal("1 Zeile(n) betroffen.", r.MessageOK);
            Assert.Equal("Suisse", DataLayer.GetSingleStringValue("SELECT BEZ FROM Tarif WHERE ID='CH'", null, cs, Sql));

            // empty text is stored as "-", an apostrophe as ´
            DataLayer.AddRow("Tarif", new[] { "ID", "BEZ" }, new[] { "IT", "" }, "u", cs, Sql);
            Assert.Equal("-", DataLayer.GetDataRow("SELECT BEZ FROM Tarif WHERE ID='IT'", null, cs, Sql)["BEZ"]);
            Assert.Equal("", DataLayer.GetSingleStringValue("SELECT BEZ FROM Tarif WHERE ID='IT'", null, cs, Sql)); // "-" reads back empty
            DataLayer.UpdateRow("Tarif", k, new[] { "IT" }, new[] { "BEZ" }, new[] { "L'Italia" }, "u", cs, Sql);
            Assert.Equal("L´Italia", DataLayer.GetSingleStringValue("SELECT BEZ FROM Tarif WHERE ID='IT'", null, cs, Sql));

            Assert.Equal("", DataLayer.DeleteRow("Tarif", k, new[] { "CH" }, cs, Sql).ErrorMessage);
            Assert.False(DataLayer.RowIsAdded("Tarif", k, new[] { "CH" }, cs, Sql));
            // An empty key value is refused with an error message naming the key column.
            Assert.StartsWith("Schlüsselwert für ID", DataLayer.UpdateRow("Tarif", k, new[] { "" }, new[] { "BEZ" }, new[] { "x" }, "u", cs, Sql).ErrorMessage);
            // ExecuteSqlCommand reports a failing statement in ErrorMessage instead of throwing.
            Assert.NotEqual("", DataLayer.ExecuteSqlCommand("UPDATE NoSuch SET A=1", cs, Sql).ErrorMessage);
        }

        [Fact]
        public void WritesBlobs()
        {
            var cs = NewDb("Portal_Users");
            Exec(cs, "INSERT INTO Portal_Users (ID, LC) VALUES ('x', 'N')");
            Exec(cs, "INSERT INTO Portal_Users (ID, LC) VALUES ('y', 'N')");
            // Two rows make sure the WHERE clause limits each parameterised update to one row. The
            // byte array is bound to @CONTENT.
            foreach (var id in new[] { "x", "y" })
            {
                var r = DataLayer.InsertBlobObject("UPDATE Portal_Users SET CONTENT=@CONTENT, CONTENTSIZE=3 WHERE ID='" + id + "'", new byte[] { 1, 2, 3 }, cs, Sql);
                Assert.Equal(1, r.RecordsAffected);
            }
            // This overload takes a MIME type and the bytes. The row then holds the new bytes, and
            // CONTENTSIZE is their count, 2, replacing the earlier 3.
            Assert.Equal("", DataLayer.InsertBlob_Objekt("Portal_Users", "y", "application/pdf", new byte[] { 9, 8 }, cs, Sql));
            var row = DataLayer.GetDataRow("SELECT * FROM Portal_Users WHERE ID='y'", null, cs, Sql);
            Assert.Equal(new byte[] { 9, 8 }, (byte[])row["CONTENT"]);
            Assert.Equal("2", row["CONTENTSIZE"].ToString());
            // Given a path to a file the test never creates, this overload still returns an empty
            // message.
            Assert.Equal("", DataLayer.InsertBlob_Objekt("Portal_Users", "y", Path.Combine(Path.GetTempPath(), "fehlt.pdf"), cs, Sql));
            // IsBlobField gets no connection string, so it answers from the table and column names
            // alone.
            Assert.True(DataLayer.IsBlobField("Portal_Users", "CONTENT"));
            Assert.False(DataLayer.IsBlobField("Portal_Users", "BEZ"));
        }

        [Fact]
        public void ProbesAndChangesColumnsAndTables()
        {
            var cs = NewDb("Tarif");
            Exec(cs, "INSERT INTO Tarif (ID, BEZ, LC) VALUES ('CH', '12', 'N')");
            Assert.Equal("", DataLayer.DbFieldAdd("Tarif", "CODE", DataLayer.FieldType.Text, 5, cs, Sql));
            Assert.Equal("", DataLayer.DbFieldAdd("Tarif", "NUM", DataLayer.FieldType.Int32, 0, cs, Sql));
            Assert.Equal("", DataLayer.DbFieldAdd("Tarif", "NUM", DataLayer.FieldType.Int32, 0, cs, Sql)); // exists: no-op
            Assert.True(DataLayer.DbFieldExists("Tarif", "CODE", cs, Sql));
            Assert.False(DataLayer.DbFieldExists("Tarif", "NOPE", cs, Sql));
            Assert.True(DataLayer.DbTableExists("Tarif", cs, Sql));
            Assert.False(DataLayer.DbTableExists("NoSuch", cs, Sql));
            Assert.True(DataLayer.DbFieldTypeIsZahl("Tarif", "NUM", cs, Sql));
            Assert.False(DataLayer.DbFieldTypeIsZahl("Tarif", "CODE", cs, Sql));

            // Converting the text column BEZ, which holds '12', to Int32 keeps the value. The
            // checks after it show that the column is numeric and that no TempFeld column is left
            // behind.
            Assert.Equal("", DataLayer.DbTextFieldTo("Tarif", "BEZ", DataLayer.FieldType.Int32, cs, Sql));
            Assert.True(DataLayer.DbFieldTypeIsZahl("Tarif", "BEZ", cs, Sql));
            Assert.Equal("12", DataLayer.GetSingleStringValue("SELECT BEZ FROM Tarif WHERE ID='CH'", null, cs, Sql));
            Assert.False(DataLayer.DbFieldExists("Tarif", "TempFeld", cs, Sql));
            // Not every target type is accepted: asking for Date returns a message instead of
            // converting.
            Assert.StartsWith("Es werden nur", DataLayer.DbTextFieldTo("Tarif", "BEZ", DataLayer.FieldType.Date, cs, Sql));

            Exec(cs, "UPDATE Tarif SET CODE='ABCDE'");
            Assert.Equal("", DataLayer.DbTextFieldResize("Tarif", "CODE", 10, cs, Sql)); // without the OLE DB size probe
            Assert.Equal("ABCDE", DataLayer.GetSingleStringValue("SELECT CODE FROM Tarif", null, cs, Sql));
            Assert.False(DataLayer.DbFieldExists("Tarif", "TempFeld", cs, Sql));
            Assert.Equal("", DataLayer.DbFieldDelete("Tarif", "CODE", cs, Sql));
            Assert.False(DataLayer.DbFieldExists("Tarif", "CODE", cs, Sql));
            // DbTableDelete reports success as a bool, unlike the string results of the other Db*
            // methods.
            Assert.True(DataLayer.DbTableDelete("Tarif", cs, Sql));
            Assert.False(DataLayer.DbTableExists("Tarif", cs, Sql));
        }

        [Fact]
        public void SchemaCatalogueEditableTableAndUpgrade()
        {
            // GetKeyFields and DbTableGetColumnList answer from a built-in table catalogue, with
            // no connection. An unknown table gives null keys but an empty column list.
            Assert.Equal(new[] { "ANWENDER", "REGISTER", "SUBREGISTER", "EINTRAG" }, DataLayerSchema.GetKeyFields("Settings"));
            Assert.Equal(new[] { "ID" }, DataLayerSchema.GetKeyFields("Raum"));
            Assert.Null(DataLayerSchema.GetKeyFields("NoSuch"));
            Assert.Equal("", DataLayerSchema.DbTableGetColumnList("NoSuch", Sql));
            Assert.EndsWith("MDATUM VarChar(10), LC VarChar(1)", DataLayerSchema.DbTableGetColumnList("Raum", Sql));

            var cs = NewDb("Raum", "Gebaeude");
            Exec(cs, "INSERT INTO Raum (ID, BEZ, LC) VALUES ('R1', 'Saal', 'N')");
            Exec(cs, "INSERT INTO Raum (ID, BEZ, LC) VALUES ('R2', 'Alt', 'J')");
            // Without more arguments only R1 comes back, so the row with LC 'J' is left out. With
            // true and the filter ID<>'R1', R2 is returned, so that call includes such rows.
            var dt = DataLayerSchema.GetDataTable("Raum", cs);
            Assert.Equal("R1", One(dt)["ID"]);
            Assert.True(dt.Columns["LC"].ReadOnly);
            Assert.Equal("R2", One(DataLayerSchema.GetDataTable("Raum", cs, true, "ID<>'R1'"))["ID"]);

            // SetPrimaryKey returns an empty string on success. It returns different messages for
            // a table without a unique key and for a table with no key definition.
            Assert.Equal("", DataLayerSchema.SetPrimaryKey("Raum", cs));
            Assert.Equal("Die Tabelle Settings enthält keinen eindeutigen Schlüssel.", DataLayerSchema.SetPrimaryKey("Settings", cs));
            Assert.Equal("Für die Tabelle NoSuch ist kein Schlüssel definiert.", DataLayerSchema.SetPrimaryKey("NoSuch", cs));

            // UpdateDb, run on a database holding only Raum and Gebaeude, creates the missing
            // tables, as GebKataster with PARZNR and Journal show.
            Assert.Equal("", DataLayerSchema.UpdateDb(cs, Sql));
            Assert.True(DataLayer.DbTableExists("GebKataster", cs, Sql));
            Assert.True(DataLayer.DbFieldExists("GebKataster", "PARZNR", cs, Sql));
            Assert.True(DataLayer.DbTableExists("Journal", cs, Sql));
        }

        [Fact]
        public void UpgradeStepsAndViews()
        {
            var cs = NewConnectString();
            Assert.Equal("", UpdateDB.AufgabenInitAutoPrüfung(cs)); // no QmsPendenz: nothing to do
            Tables(cs, "QmsPendenz");
            var far = DateTime.Today.AddDays(10);
            var near = DateTime.Today.AddDays(1);
            // Rows A and B have a deadline ten days away and STATUS N, C has one a day away, and D
            // has STATUS J. FRIST is stored as dd.MM.yyyy and FRISTSORT as yyyy.MM.dd.
            foreach (var (id, d, st) in new[] { ("A", far, "N"), ("B", far, "N"), ("C", near, "N"), ("D", far, "J") })
                Exec(cs, "INSERT INTO QmsPendenz (ID, FRIST, FRISTSORT, MAHNUNG, STATUS, LC) VALUES ('" + id + "','" + d.ToString("dd.MM.yyyy") + "','" + d.ToString("yyyy.MM.dd") + "','-','" + st + "','N')");
            // Only A and B get their FRIST date in MAHNUNG. C, due in one day, and D, with status
            // J, keep "-".
            Assert.Equal("", UpdateDB.AufgabenInitAutoPrüfung(cs));
            var dt = DataLayer.GetData("SELECT ID, MAHNUNG FROM QmsPendenz ORDER BY ID", null, cs, Sql);
            Assert.Equal(new object[] { far.ToString("dd.MM.yyyy"), far.ToString("dd.MM.yyyy"), "-", "-" },
                new[] { dt.Rows[0]["MAHNUNG"], dt.Rows[1]["MAHNUNG"], dt.Rows[2]["MAHNUNG"], dt.Rows[3]["MAHNUNG"] });

            Tables(cs, "RaumBelegt", "RaumBelegtRelation");
            Assert.Equal("", DataLayer.DbFieldDelete("RaumBelegt", "TARIF_ID", cs, Sql)); // a RaumBelegt from before 2.1.0
            Exec(cs, "INSERT INTO RaumBelegt (ID, LC) VALUES ('b1','N')");
            Exec(cs, "INSERT INTO RaumBelegtRelation (APPOINT_ID, TARIF_ID) VALUES ('b1','T7')");
            // Preistabelle adds TARIF_ID back and fills it from the RaumBelegtRelation row whose
            // APPOINT_ID equals the booking ID, so b1 gets T7.
            Assert.Equal("", UpdateDB.Preistabelle(cs));
            Assert.Equal("T7", DataLayer.GetSingleStringValue("SELECT TARIF_ID FROM RaumBelegt WHERE ID='b1'", null, cs, Sql));

            var cs2 = NewDb("GebEingang", "Strasse");
            Exec(cs2, "INSERT INTO Strasse (ID, SPLZNAME, LC) VALUES ('S1', 'Bern', 'N')");
            Exec(cs2, "INSERT INTO GebEingang (ID, GEBID, EINGNR, GSTR, GEINR, STRID, LC) VALUES ('E1','G1','00','Hauptgasse','1-a','S1','N')");
            Exec(cs2, "INSERT INTO GebEingang (ID, GEBID, EINGNR, GSTR, GEINR, STRID, LC) VALUES ('E2','G1','01','Nebengasse','2','S1','N')");
            // Of building G1's two entrances, only E1 with EINGNR 00 appears. STRASSE joins GSTR
            // and GEINR with the hyphen dropped (1-a becomes 1a), and ORT is the SPLZNAME of the
            // street linked by STRID.
            Assert.Equal("", DataLayerViews.CreateViewBuildingEntrance(cs2, Sql));
            var v = DataLayer.GetData("SELECT STRASSE, ORT FROM v_BuildingEntrance", null, cs2, Sql);
            Assert.Equal("Hauptgasse 1a", One(v)["STRASSE"]);
            Assert.Equal("Bern", v.Rows[0]["ORT"]);
            Assert.Equal("", DataLayerViews.CreateViewBuildingEntrance(cs2, Sql)); // again: dropped and made anew
            Exec(cs2, "INSERT INTO GebEingang (ID, GEBID, EINGNR, GSTR, GEINR, STRID, LC) VALUES ('E3','G2','00','Hauptgasse','3','S1','N')");
            // E3 adds a second building with an 00 entrance, so v_Haupteingang has one row per
            // building, two in all.
            Assert.Equal("", DataLayerViews.CreateViewGebäudeHaupteingang(cs2, Sql));
            Assert.Equal(2, DataLayer.GetData("SELECT GEBID FROM v_Haupteingang", null, cs2, Sql).Rows.Count);
        }

        [Fact]
        public void SqlClientOnCallerHeldConnection()
        {
            var cs = NewDb("Tarif");
            // The caller opens and owns the connection, and the final assert shows the
            // DataLayerSqlClient calls leave it open. AdjustProvider1 removes any Provider part,
            // which SqlConnection does not accept.
            using (var conn = new SqlConnection(DataLayerSqlClient.AdjustProvider1(cs)))
            {
                conn.Open();
                var data = new[] { DataLayer.CreateDataColumn("BEZ", "Schweiz") };
                // The first call inserts CH and the second updates it. The SELECT then shows one
                // row, with LC filled as N.
                Assert.Equal("", DataLayerSqlClient.UpdateTable("Tarif", Key("ID", "CH"), data, "u", conn).ErrorMessage);
                data = new[] { DataLayer.CreateDataColumn("BEZ", "Suisse") };
                Assert.Equal("", DataLayerSqlClient.UpdateTable("Tarif", Key("ID", "CH"), data, "u", conn).ErrorMessage);
                var dt = DataLayerSqlClient.GetDataTable("SELECT BEZ, LC FROM Tarif", null, conn).Table;
                Assert.Equal("Suisse", One(dt)["BEZ"]);
                Assert.Equal("N", dt.Rows[0]["LC"]);
                Assert.Equal("Suisse", DataLayerSqlClient.ExecuteScalar("SELECT BEZ FROM Tarif WHERE ID=@ID", Key("ID", "CH"), conn).Value);
                // LC is cleared through a separate connection. UpdateTable must still find and
                // update the row.
                Exec(cs, "UPDATE Tarif SET LC=NULL");
                data = new[] { DataLayer.CreateDataColumn("BEZ", "Svizzera") };
                Assert.Equal("", DataLayerSqlClient.UpdateTable("Tarif", Key("ID", "CH"), data, "u", conn).ErrorMessage);
                Assert.Equal("Svizzera", One(DataLayerSqlClient.GetDataTable("SELECT BEZ FROM Tarif", null, conn).Table)["BEZ"]);

                // The two queries differ only in top 1. The test expects that form to report no
                // error and an empty value, and the plain form to report an error.
                var miss = DataLayerSqlClient.ExecuteScalar("select top 1 LC from NoSuch", null, conn);
                Assert.Equal("", miss.ErrorMessage);
                Assert.Equal("", miss.Value);
                Assert.NotEqual("", DataLayerSqlClient.ExecuteScalar("select LC from NoSuch", null, conn).ErrorMessage);
                Assert.Equal("", DataLayerSqlClient.DeleteRow("Tarif", Key("ID", "CH"), conn).ErrorMessage);
                Assert.Equal(ConnectionState.Open, conn.State);
            }
        }
    }
}
