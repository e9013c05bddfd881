Imports gecko.Lib.Data
Imports gecko.Lib.Settings

Public Class DataTests
    <Fact>
    Public Sub SqlTextFunctions()
        ' A leading or trailing asterisk becomes the SQL wildcard %, and the result carries its
        ' own leading space, the Like keyword and the quotes, so it can be appended directly after
        ' a column name.
        Assert.Equal(" Like '%abc'", Db.CreateSearchLike("*abc"))
        Assert.Equal(" Like '%abc%'", Db.CreateSearchLike("*abc*"))
        ' The Provider entry is removed whether it stands first or last in the connection string;
        ' the two asserts cover both positions.
        Assert.DoesNotContain("Provider", Db.RemoveProviderFromConnectString("Provider=SQLOLEDB;Data Source=127.0.0.1,1;Initial Catalog=x"))
        Assert.DoesNotContain("Provider", Db.RemoveProviderFromConnectString("Data Source=127.0.0.1,1;Initial Catalog=x;Provider=SQLOLEDB"))
        ' The type name depends on the connection string. A Jet provider string makes dbInt16 come
        ' out as the Access name Short, again with a leading space for appending.
        Assert.Equal(" Short", Db.MapDataType(Db.DbType.dbInt16, "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=x.mdb"))
    End Sub

    <Fact>
    Public Sub WritesReadsChangesAndDeletesRecords()
        ' Each test gets its own fresh database holding only the named tables, so counts and IDs
        ' below start from an empty table.
        Dim cs = TestDb.NewDb("Import")
        Assert.Equal("", Db.RecAdd("Import", {"TYPE", "ID", "BEZ1"}, {"T1", "4711", "Muster"}, "admin", cs))
        Assert.Equal("", Db.RecAdd("Import", {"TYPE", "ID", "BEZ1"}, {"T1", "4712", "Beispiel"}, "admin", cs))
        Assert.True(Db.RecIsAdded("Import", {"TYPE", "ID"}, {"T1", "4711"}, cs))
        Dim keys = DataMapping.CollectDataColumns("Import", {"TYPE", "ID"}, {"T1", "4711"})
        ' Passing the column list from CollectDataColumns must give the same answer as the plain
        ' key lookup, both before and after the delete.
        Assert.True(Db.RecIsAdded("Import", {"TYPE", "ID"}, {"T1", "4711"}, cs, keys))
        Dim dt = Db.GetDataTable("SELECT ID, BEZ1, LC, BENUTZER FROM Import ORDER BY ID", cs)
        Assert.Equal(2, dt.Rows.Count)
        ' Neither insert sets LC, yet the stored row reads N, so RecAdd fills that column itself.
        Assert.Equal("N", dt.Rows(0)("LC"))
        Assert.Equal("admin", dt.Rows(1)("BENUTZER"))
        Assert.Equal("", Db.RecEdit("Import", {"BEZ1"}, {"Geändert"}, {"TYPE", "ID"}, {"T1", "4711"}, "admin", cs))
        Assert.Equal("Geändert", Db.GetDataRow("SELECT BEZ1 FROM Import WHERE ID='4711'", cs)("BEZ1"))
        Assert.Equal("", Db.RecDel("Import", {"TYPE", "ID"}, {"T1", "4711"}, cs))
        Assert.False(Db.RecIsAdded("Import", {"TYPE", "ID"}, {"T1", "4711"}, cs))
        Assert.False(Db.RecIsAdded("Import", {"TYPE", "ID"}, {"T1", "4711"}, cs, keys))
        ' A blank field name with a blank value is accepted and must not break the INSERT.
        Assert.Equal("", Db.RecAdd("Import", {"TYPE", "ID", ""}, {"T1", "4713", ""}, "admin", cs))
        Dim fk = TestDb.NewDb("Faktura")
        ' The culture is switched to de-DE so that 1,5 and 2,5 use a decimal comma. The Finally
        ' block restores it, so a failing assert cannot leave other tests on the wrong culture.
        Dim kultur = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal("", Db.RecAdd("Faktura", {"ID", "MENGE"}, {"f1", "1,5"}, "admin", fk))
            Assert.Equal("", Db.RecEdit("Faktura", {"MENGE"}, {"2,5"}, {"ID"}, {"f1"}, "admin", fk))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = kultur
        End Try
        ' The value 2,5 entered under de-DE has to be stored as the number 2.5, not as 25 or as
        ' text.
        Assert.Equal(2.5, CDbl(Db.GetDataRow("SELECT MENGE FROM Faktura WHERE ID='f1'", fk)("MENGE")))
        ' A connection string that names an XML file which does not exist makes RecIsAdded return
        ' False instead of throwing.
        Assert.False(Db.RecIsAdded("Import", {"TYPE", "ID"}, {"T1", "4711"}, Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xml")))
    End Sub

    <Fact>
    Public Sub MissingTableGivesNothingFalseAndErrorText()
        Dim cs = TestDb.NewDb("Bereich")
        ' A failing SELECT gives Nothing instead of an empty table, and a failing command returns
        ' non-empty error text.
        Assert.Null(Db.GetDataTable("SELECT ID FROM NoSuchTable", cs))
        Assert.NotEqual("", Db.DbsExecuteNoneQuery("UPDATE NoSuchTable SET ID='1'", cs))
        Assert.True(Db.TableExists("Bereich", cs))
        Assert.False(Db.TableExists("NoSuchTable", cs))
    End Sub

    <Fact>
    Public Sub NewIdsAndKeyFields()
        Dim cs = TestDb.NewDb("Stamm")
        TestDb.Exec(cs, "INSERT INTO Stamm (TYP, ID, BEZ) VALUES ('F','000122','a')")
        TestDb.Exec(cs, "INSERT INTO Stamm (TYP, ID, BEZ) VALUES ('F','000123','b')")
        ' The highest ID is 000123, so the next one is 000124, left-padded with zeros to the
        ' requested width of 6.
        Assert.Equal("000124", Db.GetNewID("Stamm", "ID", cs, 6))
        ' Key fields come back in a fixed order for the table name and type code, and the test
        ' compares all five by position.
        Assert.Equal({"FALLID", "ZNR", "ID", "TYP", "PARZNR"}, Db.GetKeyFields("PenAdr", "U"))
        ' Without arguments GetNewID returns a 36-character text, the length of a GUID written
        ' with hyphens.
        Assert.Equal(36, Db.GetNewID().Length)
        ' an empty ID format (the default) numbers plainly
        Dim pk = TestDb.NewDb("Pendenz")
        TestDb.Exec(pk, "INSERT INTO Pendenz (ID, BEREICH) VALUES ('41','B1')")
        ' Case numbers are counted per area: B1 already holds 41 and so gets 42, while B2 has no
        ' rows and starts at 1.
        Assert.Equal("42", Db.GetNewFallID("PEKO", pk, "B1"))
        Assert.Equal("1", Db.GetNewFallID("PEKO", pk, "B2"))
        ' unpadded numbers: 10 is higher than 9, though it sorts lower as text
        TestDb.Exec(pk, "INSERT INTO Pendenz (ID, BEREICH) VALUES ('9','B3')")
        TestDb.Exec(pk, "INSERT INTO Pendenz (ID, BEREICH) VALUES ('10','B3')")
        ' B3 holds 9 and 10. Compared as text the maximum would be 9 and the result 10, so the
        ' result 11 shows the maximum is taken numerically.
        Assert.Equal("11", Db.GetNewFallID("PEKO", pk, "B3"))
        ' With width 0 the area is ignored and the IDs 41, 9 and 10 are compared as numbers,
        ' giving 42 with no padding.
        Assert.Equal("42", Db.GetNewID("Pendenz", "ID", pk, 0))
        Dim bk = TestDb.NewDb("PenKopf")
        Dim j = Date.Today.ToString("yyyy")
        TestDb.Exec(bk, "INSERT INTO PenKopf (ID, ZNR) VALUES ('" & j & "-99','00')")
        TestDb.Exec(bk, "INSERT INTO PenKopf (ID, ZNR) VALUES ('" & j & "-100','00')")
        ' For BAKO the number has the form year-counter. With year-99 and year-100 present, the
        ' next one is year-101, which again requires a numeric comparison of the part after the
        ' hyphen.
        Assert.Equal(j & "-101", Db.GetNewFallID("BAKO", bk))
    End Sub

    <Fact>
    Public Sub StoresDocumentAsBlob()
        Dim cs = TestDb.NewDb("AdresseDok")
        TestDb.Exec(cs, "INSERT INTO AdresseDok (ID) VALUES ('d1')")
        Dim f = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".pdf")
        File.WriteAllBytes(f, {1, 2, 3, 4})
        ' Row d1 is inserted first, and the call then loads the file's bytes into that row's
        ' CONTENT column.
        Assert.Equal("", Db.InsertBlob_Objekt("AdresseDok", "d1", f, cs))
        Dim dr = Db.GetDataRow("SELECT CONTENT, CONTENTSIZE FROM AdresseDok WHERE ID='d1'", cs)
        Assert.Equal(New Byte() {1, 2, 3, 4}, CType(dr("CONTENT"), Byte()))
    End Sub

    <Fact>
    Public Sub CreatesTablesFromCatalogue()
        Dim cs = TestDb.NewConnectString()
        ' GetSqlNewTable only builds the CREATE TABLE text from the catalogue; the connection
        ' string is passed along, but nothing is created here.
        Assert.StartsWith("CREATE TABLE [dbo].Portal_UserRoles (UserID VarChar(40)", DbAll.GetSqlNewTable("Portal_UserRoles", cs))
        Assert.Equal("", Db.DbTableCreate("v_land", cs))
        Assert.True(Db.TableExists("v_land", cs))
        ' Creating a table that already exists, or one the catalogue does not know, returns error
        ' text instead of an empty string.
        Assert.NotEqual("", Db.DbTableCreate("v_land", cs))
        Assert.NotEqual("", Db.DbTableCreate("NoSuchTable", cs))
    End Sub

    <Fact>
    Public Sub CreatesEveryCatalogueTableThenUpdates()
        ' The table names are read from the catalogue source file, whose path is relative to the
        ' test assembly's output folder. Every name compared in a strTableName.ToUpper = "..."
        ' test is collected, and Distinct removes names that appear more than once.
        Dim src = File.ReadAllText(Path.Combine(Path.GetDirectoryName(GetType(DataTests).Assembly.Location), "../../../../../002_geckoLib/src/Data/DbAll.vb"))
        Dim names = System.Text.RegularExpressions.Regex.Matches(src, "strTableName.ToUpper = ""(\w+)"".ToUpper").Cast(Of System.Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value).Distinct().ToArray()
        ' This guards the regular expression: if the pattern stopped matching, the loop would pass
        ' with nothing in it.
        Assert.True(names.Length > 150)
        Dim cs = TestDb.NewConnectString()
        For Each t In names
            Dim msg = Db.DbTableCreate(t, cs)
            ' A create may also report that the table already exists ("besteht bereits.") when an
            ' earlier name in this loop has created it, so only other messages fail; the assert
            ' message names the table.
            Assert.True(msg = "" OrElse msg.EndsWith("besteht bereits."), t & ": " & msg)
        Next
        ' The update steps run against a schema that holds every catalogue table, and each must
        ' report success.
        Dim u As New Update(cs)
        Assert.Equal("", u.SharedTabellen())
        Assert.Equal("", u.Version82())
        Assert.Equal("", u.UpdateTableBaustatistik())
    End Sub

    <Fact>
    Public Sub UpdatesSchemaAndVersion()
        Dim cs = TestDb.NewDb("Mandant", "v_plz")
        ' The column is dropped first so that SharedTabellen has to add it again.
        Db.DbFieldDelete("v_plz", "ORTSNAME_LANG", cs)
        Dim u As New Update(cs)
        Assert.Equal("", u.SharedTabellen())
        Assert.True(Db.DbFieldExists("v_plz", "ORTSNAME_LANG", cs))
        ' The version is kept in the Mandant row with ID SYSTEM and MODUL ALLE, in FELD1. A later
        ' call overwrites the earlier value, so 8.3 remains.
        Assert.Equal("", u.SetNewVersion("8.2"))
        Assert.Equal("", u.SetNewVersion("8.3"))
        Assert.Equal("8.3", Db.GetDataRow("SELECT FELD1 FROM Mandant WHERE ID='SYSTEM' AND MODUL='ALLE'", cs)("FELD1"))
    End Sub

    <Fact>
    Public Sub DropsObsoleteTablesAndColumns()
        Dim cs = TestDb.NewDb("Gebaeude")
        TestDb.Exec(cs, "CREATE TABLE AkteKopie (ID VarChar(20))")
        ' DbFieldAdd returns a Boolean, unlike the text results of most other calls.
        Assert.True(Db.DbFieldAdd("Gebaeude", "GBAUMONAT", "Text", 10, cs))
        ' The cleanup must drop both the copy table AkteKopie and the added column GBAUMONAT.
        Assert.Equal("", New Update(cs).DeleteUnusedTablesAndFields())
        Assert.False(Db.TableExists("AkteKopie", cs))
        Assert.False(Db.DbFieldExists("Gebaeude", "GBAUMONAT", cs))
    End Sub

    <Fact>
    Public Sub ChangesColumnsAndFillsData()
        Dim cs = TestDb.NewDb("PenKopf", "Adresse")
        Assert.Equal("", Update.ChangeFeldtypPenkopfBEZ2(cs))
        TestDb.Exec(cs, "INSERT INTO Adresse (ID, VORNAME) VALUES ('1','Anna')")
        TestDb.Exec(cs, "INSERT INTO Adresse (ID, VORNAME) VALUES ('2','Beat')")
        Assert.Equal("", New Update(cs).ResizeAdresseVornameAndFillRufname())
        ' After the resize, RUFNAME is filled from VORNAME row by row.
        Assert.Equal("Beat", Db.GetDataRow("SELECT RUFNAME FROM Adresse WHERE ID='2'", cs)("RUFNAME"))
    End Sub

    <Fact>
    Public Sub UpdateKumuleCorrectsEarlyDates()
        Dim cs = TestDb.NewDb("Settings", "Stamm", "PenPos", "PenKopf", "BauPRO")
        ' Dates before 1900 are raised to 01.01.1900. DATSORT is corrected together with DATUM,
        ' while the 2025 row stays untouched.
        TestDb.Ins(cs, "PenPos", "FALLID, ZNR, FOLGE, DATUM, DATSORT", "'24-1', '1', '00', '31.12.1899', '1899.12.31'")
        TestDb.Ins(cs, "PenPos", "FALLID, ZNR, FOLGE, DATUM, DATSORT", "'24-1', '2', '00', '03.03.2025', '2025.03.03'")
        Assert.Equal("", New UpdateKumule(cs).KumulativeÄnderungen())
        Dim dt = TestDb.Rows(cs, "SELECT DATUM, DATSORT FROM PenPos ORDER BY ZNR")
        Assert.Equal({"01.01.1900", "1900.01.01", "03.03.2025"}, {dt.Rows(0)("DATUM"), dt.Rows(0)("DATSORT"), dt.Rows(1)("DATUM")})
        ' The same update must also work when the BauPRO table is missing.
        Dim ohneBauPro = TestDb.NewDb("Settings", "Stamm", "PenPos", "PenKopf")
        TestDb.Ins(ohneBauPro, "PenPos", "FALLID, ZNR, FOLGE, DATUM, DATSORT", "'24-1', '1', '00', '31.12.1899', '1899.12.31'")
        Assert.Equal("", New UpdateKumule(ohneBauPro).KumulativeÄnderungen())
        Assert.Equal("01.01.1900", TestDb.One(ohneBauPro, "SELECT DATUM FROM PenPos"))
    End Sub

    <Fact>
    Public Sub MaintainsKeysIndexesAndViews()
        Dim cs = TestDb.NewDb("Adresse", "Stamm", "PenKopf", "PenAdr", "PenParzGeb", "Parzelle", "Bereich", "MyInternCode")
        Assert.Equal("", SqlServerWartung.CreatePrimaryKey("Adresse", "ID", "PK_Adresse", False, cs))
        Assert.Equal("", SqlServerWartung.CreateIndex("Stamm", "TYP, ID", "IX_Stamm", False, True, cs))
        Assert.Equal("", SqlServerWartung.ReorganizeIndex("Stamm", "IX_Stamm", cs))
        Assert.Equal("", SqlServerWartung.RebuildIndex("Stamm", "IX_Stamm", cs))
        ' Rebuilding an index that does not exist returns error text.
        Assert.NotEqual("", SqlServerWartung.RebuildIndex("Stamm", "IX_Missing", cs))
        Assert.Equal("", SqlServerWartung.DeleteIndex("Stamm", "IX_Stamm", cs))
        Assert.Equal("", CreateViews.Baugesuche(cs))
        ' Creating the views a second time must also succeed, so the call can run on a database
        ' that already has them.
        Assert.Equal("", CreateViews.Baugesuche(cs))
        Assert.NotNull(Db.GetDataTable("SELECT * FROM VwBaugesuch", cs))
    End Sub

    <Fact>
    Public Sub StagesImportRows()
        Dim cs = TestDb.NewDb("Import")
        Assert.Equal("", Import.Save("T1", New Import.dataToSave With {.Nummer = "1", .Name = "X"}, cs))
        Assert.Equal("", Import.Save("T1", New Import.dataToSave With {.Nummer = "2", .Name = "Y"}, cs))
        Assert.Equal(2, Db.GetDataTable("SELECT ID FROM Import WHERE TYPE='T1'", cs).Rows.Count)
        Assert.Equal("", Import.Delete("T1", cs))
        Assert.Equal(0, Db.GetDataTable("SELECT ID FROM Import", cs).Rows.Count)
    End Sub

    <Fact>
    Public Sub KeepsUserSettings()
        Dim cs = TestDb.NewDb("Settings")
        Settings.Data.WriteValue("u1", "Setup", "Option1", "1", cs)
        Settings.Data.WriteValue("u1", "Setup", "Option2", "2", cs)
        ' A second write to the same user, section and key replaces the value, so Option2 reads 3
        ' and not 2.
        Settings.Data.WriteValue("u1", "Setup", "Option2", "3", cs)
        Assert.Equal("1", Settings.Data.GetValue("u1", "Setup", "Option1", "0", cs))
        Assert.Equal("3", Settings.Data.GetValue("u1", "Setup", "Option2", "0", cs))
        ' An unknown key returns the default passed as the last argument.
        Assert.Equal("0", Settings.Data.GetValue("u1", "Setup", "Unknown", "0", cs))
    End Sub

    <Fact>
    Public Sub KeepsWebUserSettings()
        Dim cs = TestDb.NewDb("Settings")
        ' A user with no stored setting gets the language de. After writing fr for u1 under
        ' WebUserSets, only u1 changes and u2 keeps de.
        Assert.Equal("de", New Web.UserSettings().GetSettings("u1", cs).Sprache)
        Settings.Data.WriteValue("u1", "WebUserSets", "", Web.key.Sprache, "fr", cs)
        Assert.Equal("fr", New Web.UserSettings().GetSettings("u1", cs).Sprache)
        Assert.Equal("de", New Web.UserSettings().GetSettings("u2", cs).Sprache)
    End Sub

    <Fact>
    Public Sub ImportsOwnersWithWholeShareByDefault()
        Dim cs = TestDb.NewDb("Besitzer")
        Dim dt As New DataTable
        For Each c In {"ID", "ID2", "GULTIGBIS", "ANTEILZAEHLER", "ANTEILNENNER"}
            dt.Columns.Add(c)
        Next
        ' Empty share fields are saved as the whole share 1/1, while the given 1/2 is kept. Rows
        ' are sorted by ID2 so A1 comes first.
        dt.Rows.Add("123", "A1", "-", "", "")
        dt.Rows.Add("123", "A2", "-", "1", "2")
        Dim imp As New Import(dt, "Besitzer", True, "u", cs)
        For Each dr As DataRow In dt.Rows
            Assert.Equal("", imp.SaveDatensatz(dr, True))
        Next
        Dim r = Db.GetDataTable("SELECT ANTEILZAEHLER, ANTEILNENNER FROM Besitzer ORDER BY ID2", cs)
        Assert.Equal("1/1", r.Rows(0)(0).ToString & "/" & r.Rows(0)(1).ToString)
        Assert.Equal("1/2", r.Rows(1)(0).ToString & "/" & r.Rows(1)(1).ToString)
    End Sub

    <Fact>
    Public Sub NamesTables()
        Assert.Equal("Mitarbeitende", Tabellen.ObjectFriendlyName("M", , , True))
    End Sub
End Class
