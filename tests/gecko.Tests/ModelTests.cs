/*
 * Tests the runtime models (users, guest actions, account connect strings, proxy settings,
 * postcode lookup) and the file jobs (XML files as tables, encryption, delimited text files). Each
 * database test gets its own database through the TestDb helpers. NewDb creates only the tables it
 * is given, and GuestActions creates its own table. File tests work in a fresh temporary folder,
 * so tests share no data and can run in any order.
 */
using System;
using System.Data;
using System.Globalization;
using System.IO;
using System.Threading;
using gecko.runtime;
using gecko.runtime.BusinessModels;
using Xunit;
using static gecko.Tests.TestDb;
using Users = gecko.runtime.UsersModel.Users;

namespace gecko.Tests
{
    /// <summary>gecko.runtime models (users, guest actions, account/proxy, postcodes) and file jobs (XML table, encryption, CSV).</summary>
    public class ModelTests
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so this runs before every test method.
        /// </summary>
        public ModelTests()
        {
            // Runtime code that formats or parses with the current culture then sees Swiss-German
            // conventions on any machine that runs the tests.
            Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture("de-CH");
        }

        static string TempDir()
        {
            // The GUID in "N" format has no hyphens. Each call gets its own folder, so the fixed
            // file names used below (db.xml, a.csv) never collide between tests.
            var d = Path.Combine(Path.GetTempPath(), "rt-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(d);
            return d;
        }

        [Fact]
        public void AddsUsersLogsInAndChangesPassword()
        {
            var cs = NewDb("Portal_Users");
            // An empty account argument comes back as "Default" from FindUser below.
            var max = Users.AddUser("max", "pw", "max@x.ch", "", cs, Sql);
            var eva = Users.AddUser("eva", "pw2", "eva@x.ch", "A1", cs, Sql, "", "Guest");
            Assert.Equal("", max.ErrorMessage);
            Assert.True(Guid.TryParse(max.UserID, out _));
            Assert.True(Guid.TryParse(eva.UserID, out _));
            // FindUser searches by ID or by e-mail, whichever is non-empty, and returns null
            // rather than throwing for an unknown user.
            var item = Users.FindUser("", "max@x.ch", cs, Sql);
            Assert.Equal(max.UserID, item.UserID);
            Assert.Equal("Default", item.Account);
            Assert.True(item.UserWeb);
            Assert.Equal("A1", Users.FindUser(eva.UserID, "", cs, Sql).Account);
            Assert.Null(Users.FindUser("", "nobody@x.ch", cs, Sql));

            // LoginIsValid compares against the stored hash, so the caller passes EncryptPassword
            // output. As the next line shows, either the e-mail or the user name identifies the
            // user.
            var ok = Users.LoginIsValid("max@x.ch", Encryption.EncryptPassword("pw"), cs, Sql);
            Assert.True(ok.IsValid);
            Assert.Equal(max.UserID, ok.UserID);
            Assert.True(Users.LoginIsValid("max", Encryption.EncryptPassword("pw"), cs, Sql).IsValid);
            Assert.False(Users.LoginIsValid("max@x.ch", Encryption.EncryptPassword("falsch"), cs, Sql).IsValid);
            Assert.False(Users.LoginIsValid("max@x.ch", "pw", cs, Sql).IsValid); // clear text is not the hash

            Assert.Equal(max.UserID, Users.UserId("max@x.ch", cs, Sql));
            // ChangePassword takes the new password in clear text and returns an empty string on
            // success. The following logins show that the new hash replaces the old one.
            Assert.Equal("", Users.ChangePassword("", "neu", "max@x.ch", cs, Sql));
            Assert.True(Users.LoginIsValid("max@x.ch", Encryption.EncryptPassword("neu"), cs, Sql).IsValid);
            Assert.False(Users.LoginIsValid("max@x.ch", Encryption.EncryptPassword("pw"), cs, Sql).IsValid);
            // Failures come back as German messages in the return value, not as exceptions, and
            // the same holds for an empty connect string in AddUser.
            Assert.Equal("UserID konnte nicht ermittelt und Passwort kann nicht neu gesetzt werden.", Users.ChangePassword("", "x", "nobody@x.ch", cs, Sql));
            Assert.Equal("Datenbankverbindung konnte nicht korrekt ermittelt werden.", Users.AddUser("a", "b", "c", "", "", Sql).ErrorMessage);
        }

        [Fact]
        public void CreatesAndReadsGuestActions()
        {
            // This is a bare database, because CreateTable is the code under test.
            var cs = NewConnectString();
            // The first call creates the table and reports -1 rows affected. The second call finds
            // the table already there and returns a message instead of failing.
            Assert.Equal("-1 Zeile(n) betroffen.", GuestActions.CreateTable(cs, Sql));
            Assert.Equal("Tabelle Portal_GuestActions besteht bereits.", GuestActions.CreateTable(cs, Sql));
            // Action 40 resolves to the table name "RaumBelegt", while action 7 below resolves to
            // an empty name.
            var a1 = GuestActions.AddAction(40, "b1", "", "gast@x.ch", "A1", cs, Sql);
            var a2 = GuestActions.AddAction(40, "b2", "o2", "gast@x.ch", "A1", cs, Sql);
            Assert.Equal("", a1.ErrorMessage);
            Assert.NotEqual(a1.ID, a2.ID);
            var g = GuestActions.GetAction(a1.ID, cs);
            Assert.Equal(40, g.ActionID);
            Assert.Equal("RaumBelegt", g.TableName);
            Assert.Equal("b1", g.ItemID);
            Assert.Equal("", g.ObjektID); // stored "-", read back empty
            Assert.Equal("o2", GuestActions.GetAction(a2.ID, cs).ObjektID);
            Assert.Equal("", GuestActions.GetAction(GuestActions.AddAction(7, "x", "y", "u", "A1", cs, Sql).ID, cs).TableName);
            // An unknown ID yields an object with ActionID 0 rather than null.
            Assert.Equal(0, GuestActions.GetAction("nope", cs).ActionID);
        }

        [Fact]
        public void ReadsAccountConnectStringAndProxy()
        {
            var cs = NewDb("Portal_Accounts");
            Exec(cs, "INSERT INTO Portal_Accounts (ID, BEZ, CONNECTDB, LC) VALUES ('acc', 'Konto', 'Data Source=db1', 'N')");
            Assert.Equal("Data Source=db1", Modelle.DatabaseConnectString("acc", cs));
            // An unknown account gives an empty connect string.
            Assert.Equal("", Modelle.DatabaseConnectString("nope", cs));

            Tables(cs, "Mandant");
            // The Mandant table exists but has no PROXY row yet, so Get returns null.
            Assert.Null(Modelle.Proxy.Get(cs));
            // FELD0 supplies the host, FELD1 the port and FELD10 the user name, as the assertions
            // on Port, Address and UserName show.
            Exec(cs, "INSERT INTO Mandant (ID, MODUL, FLAG1, FLAG2, FELD0, FELD1, FELD2, FELD10, FELD11, FELD12, LC) VALUES ('SYSTEM', 'PROXY', '1', '0', 'px', '3128', '', 'u', 'k', '', 'N')");
            var srv = Modelle.Proxy.Get(cs);
            Assert.Equal(3128, srv.Port);
            var wp = Modelle.Proxy.Set(srv);
            Assert.Equal(new Uri("http://px:3128"), wp.Address);
            Assert.Equal("u", ((System.Net.NetworkCredential)wp.Credentials).UserName);
            srv.UseProxy = false;
            // With UseProxy cleared, Set returns no proxy at all.
            Assert.Null(Modelle.Proxy.Set(srv));
        }

        [Fact]
        public void FindsPlaceNameForPostcode()
        {
            var cs = NewConnectString();
            // This view is made by hand because the Tables helper is not used for it here.
            Exec(cs, "CREATE TABLE v_plz_neu (PLZ VarChar(4), ZUSATZZIFFER_POST SmallInt, NAME_ORT VarChar(50), B_AKTIV SmallInt, ORDNUNGSNUMMER_POST Int)");
            Exec(cs, "INSERT INTO v_plz_neu VALUES ('8000', 2, 'Zürich Post', 1, 2)");
            Exec(cs, "INSERT INTO v_plz_neu VALUES ('8000', 0, 'Zürich', 1, 1)");
            Exec(cs, "INSERT INTO v_plz_neu VALUES ('3000', 0, 'Bern', 1, 3)");
            Exec(cs, "INSERT INTO v_plz_neu VALUES ('4000', 0, 'Basel alt', 0, 4)");
            // Two active rows share 8000. The lookup returns "Zürich" (suffix digit 0, order
            // number 1) and not "Zürich Post" (2, 2).
            Assert.Equal("Zürich", KarteienModel.PLZ.OrtsnameForPlz("8000", cs));
            Assert.Equal("Bern", KarteienModel.PLZ.OrtsnameForPlz("3000", cs));
            // The only 4000 row is inactive (B_AKTIV 0), so the result is empty, just as it is for
            // an empty connect string.
            Assert.Equal("", KarteienModel.PLZ.OrtsnameForPlz("4000", cs));
            Assert.Equal("", KarteienModel.PLZ.OrtsnameForPlz("8000", ""));
        }

        [Fact]
        public void XmlFileAsTableAndExcelXml()
        {
            var d = TempDir();
            var db = Path.Combine(d, "db.xml");
            DataLayerXml.Reader.CreateFile(db, "gecko");
            var land = new DataLayerXml.Reader(db, "Land");
            land.AppendElement(new[] { "ID", "BEZ" }, new[] { "1", "Schweiz" });
            land.AppendElement(new[] { "ID", "BEZ" }, new[] { "2", "Deutschland" });
            // SQL text is run against the XML file, with WHERE and ORDER BY honoured. The provider
            // None reads the file here just as XmlFile does below.
            var dt = DataLayer.GetData("SELECT ID, BEZ FROM Land WHERE ID='2' ORDER BY BEZ", null, db, DataLayer.ProviderType.None);
            Assert.Equal(1, dt.Rows.Count);
            Assert.Equal("Deutschland", dt.Rows[0]["BEZ"]);
            Assert.Equal(new object[] { "Deutschland", "Schweiz" },
                new[] { DataLayer.GetData("SELECT BEZ FROM Land ORDER BY BEZ", null, db, DataLayer.ProviderType.XmlFile).Rows[0][0],
                        DataLayer.GetData("SELECT BEZ FROM Land WHERE ID='1'", null, db, DataLayer.ProviderType.XmlFile).Rows[0][0] });
            Assert.Equal(2, DataLayerXml.OpenFile(db).Rows.Count);
            Assert.Null(DataLayer.GetData("SELECT 1", null, db, DataLayer.ProviderType.XmlFile)); // no FROM: null, no exception
            Assert.Null(DataLayer.GetDataRow("SELECT 1", null, db, DataLayer.ProviderType.XmlFile));
            // A table name with no matching elements gives null, like a query without FROM.
            Assert.Null(DataLayer.GetData("SELECT ID FROM Fehlt", null, db, DataLayer.ProviderType.XmlFile));
            var kunde = new DataLayerXml.Reader(db, "Kunden", "Kunde");
            // The apostrophes and double quotes check that IsMatching compares values exactly,
            // even with characters that need escaping in a query expression.
            kunde.CreateElement(new[] { "NAME" }, new[] { "D'Amato" });
            kunde.CreateElement(new[] { "NAME" }, new[] { "O'Neil \"Jr\"" });
            Assert.True(kunde.IsMatching("NAME", "D'Amato"));
            Assert.True(kunde.IsMatching("NAME", "O'Neil \"Jr\""));
            // A near miss that shares the prefix "D'A" must not match.
            Assert.False(kunde.IsMatching("NAME", "D'Arc"));

            var xls = Path.Combine(d, "a.xml");
            // This is a SpreadsheetML workbook whose last row has only two cells.
            File.WriteAllText(xls, "<?xml version=\"1.0\"?><Workbook xmlns=\"urn:schemas-microsoft-com:office:spreadsheet\"><Worksheet><Table>"
                + "<Row><Cell><Data>A</Data></Cell><Cell><Data>B</Data></Cell><Cell><Data>C</Data></Cell></Row>"
                + "<Row><Cell><Data>a</Data></Cell><Cell><Data>b</Data></Cell><Cell><Data>c</Data></Cell></Row>"
                + "<Row><Cell><Data>x</Data></Cell><Cell><Data>y</Data></Cell></Row></Table></Worksheet></Workbook>");
            // With true, the first row is taken as the header and skipped, leaving 2 rows. The
            // short row is padded with an empty string.
            var t = DataLayerXml.OpenFile(xls, new[] { "A", "B", "C" }, true);
            Assert.Equal(2, t.Rows.Count);
            Assert.Equal(new object[] { "a", "b", "c" }, t.Rows[0].ItemArray);
            Assert.Equal(new object[] { "x", "y", "" }, t.Rows[1].ItemArray);
            // With false, the header row is kept as data, giving 3 rows.
            Assert.Equal(3, DataLayerXml.OpenFile(xls, new[] { "A", "B", "C" }, false).Rows.Count);
        }

        [Fact]
        public void EncryptsStringsPasswordsAndXmlFiles()
        {
            Assert.Equal("geheim", Encryption.Decrypt(Encryption.Encrypt("geheim")));
            Assert.Equal("geheim", Encryption.Decrypt(Encryption.Encrypt("geheim", true), true));
            // The flag selects a different scheme, so the two ciphertexts differ, and each
            // decrypts only with the same flag.
            Assert.NotEqual(Encryption.Encrypt("geheim"), Encryption.Encrypt("geheim", true));
            // The hash is 16 bytes written as hyphen-separated hex. Pinning it for "abc" matters
            // because stored password hashes would stop matching if the output changed.
            Assert.Equal("CE-14-73-CF-80-C6-B3-FD-A8-E3-DF-C0-06-AD-C3-15", Encryption.EncryptPassword("abc"));
            // Input that is not base64 throws instead of returning an empty string.
            Assert.Throws<FormatException>(() => Encryption.Decrypt("kein base64!"));

            var d = TempDir();
            var src = Path.Combine(d, "cfg.xml");
            File.WriteAllText(src, "<gecko><SYSTEM><id>pConnect</id><value>x</value></SYSTEM></gecko>");
            // Encrypt writes cfg.txt and FileDecrypted.xml, then zeroes its key through kernel32, which Mono lacks (README).
            Assert.Throws<EntryPointNotFoundException>(() => Encryption.XmlFile.Encrypt(src));
            // FileDecrypted.xml is written before the exception, as a copy of the source.
            Assert.Equal(File.ReadAllText(src), File.ReadAllText(Path.Combine(d, "FileDecrypted.xml")));
            // Decrypting cfg.txt yields a DataSet with one table per element name, here SYSTEM.
            var ds = Encryption.XmlFile.Decrypt(Path.Combine(d, "cfg.txt"));
            Assert.Equal("pConnect", ds.Tables["SYSTEM"].Rows[0]["id"]);
            Assert.Null(Encryption.XmlFile.Decrypt(src)); // not encrypted
        }

        [Fact]
        public void ReadsAndWritesTextFiles()
        {
            var d = TempDir();
            var csv = Path.Combine(d, "a.csv");
            File.WriteAllText(csv, "ID;BEZ\n1;Schweiz\n2;Deutschland\n");
            // With an empty separator the reader finds ";" on its own. It reads a comma file the
            // same way below.
            var dt = myBase.ReadFromTextFileToDataTable(csv, true, "", true);
            Assert.Equal(new[] { "ID", "BEZ" }, new[] { dt.Columns[0].ColumnName, dt.Columns[1].ColumnName });
            Assert.Equal(2, dt.Rows.Count);
            Assert.Equal("Deutschland", dt.Rows[1]["BEZ"]);

            var back = Path.Combine(d, "b.asc");
            myBase.WriteDataTableFile(dt, back);
            // Output is comma-separated with a header line. Carriage returns are stripped so the
            // check holds for either line ending.
            Assert.Equal("ID,BEZ\n1,Schweiz\n2,Deutschland\n", File.ReadAllText(back).Replace("\r", ""));
            var again = myBase.ReadFromTextFileToDataTable(back, true, "", false);
            Assert.Equal("Schweiz", again.Rows[0]["BEZ"]);
            // In code page 1252, "ü" is a single byte that is not valid UTF-8, yet the reader must
            // still return "Zürich".
            File.WriteAllBytes(back, System.Text.Encoding.GetEncoding(1252).GetBytes("ID,ORT\n1,Zürich\n")); // legacy ANSI file
            Assert.Equal("Zürich", myBase.ReadFromTextFileToDataTable(back, true, "", false).Rows[0]["ORT"]);

            File.WriteAllText(csv, "\"a;b\";c\n1;2\n");
            var q = myBase.ReadFromTextFileToDataTable(csv, false, ";", true, "\"");
            // With quote character ", the separator inside quotes is replaced by "#" and the
            // quotes are kept, so "a;b" stays one field.
            Assert.Equal("\"a#b\"", q.Rows[0][0]);
            File.WriteAllText(csv, "A;B\n1;2;3\n");
            Assert.Null(myBase.ReadFromTextFileToDataTable(csv, true, ";", true)); // more fields than columns
            // A missing file gives null rather than an exception.
            Assert.Null(myBase.ReadFromTextFileToDataTable(Path.Combine(d, "fehlt.csv"), true, "", true));
        }
    }
}
