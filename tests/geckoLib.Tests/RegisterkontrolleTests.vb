' Tests of the Registerkontrolle area against the SQL Server stand-in.
Imports gecko.Lib.Registerkontrolle
Imports RK = gecko.Lib.Registerkontrolle

''' <summary>
''' Each xUnit fact creates its own database with TestDb.NewDb, naming only the tables it touches,
''' so no rows carry over between facts. Rows are seeded through the library's own Save methods or
''' through direct SQL. Results are checked either through library lookups or through the One and
''' Rows query helpers. Library calls report failure as a message string, where an empty string
''' means success, which is why nearly every call is wrapped in Assert.Equal("", ...).
''' </summary>
Public Class RegisterkontrolleTests

    ' ---- test data helpers (SQL only for rows the jobs read, never for what they write) ----
    Private Shared Function Fall(cs As String, bereich As String, id As String, bez As String, Optional datum1 As String = "01.02.2024") As String
        ' The record number is always passed as "0", and later lookups in these facts read it back
        ' as "00". The Datum1 default gives every case a parseable date unless a caller overrides
        ' it.
        Dim it As New Geschäft.Item With {.ID = id, .ZNR = "0", .Bereich = bereich, .Bezeichnung = bez, .Datum1 = datum1}
        ' Returns the message from Save unchanged, so callers can assert on it. An empty string
        ' means the row was written.
        Return it.Save("u", cs)
    End Function
    ''' <summary>
    ''' Writes a minimal person row with the same text in BEZ, BEZ1 and NACHNAME, which is enough
    ''' for joins that display an address name. The values are concatenated into the SQL without
    ''' escaping, so callers pass only literals that contain no apostrophe.
    ''' </summary>
    Private Shared Sub Adresse(cs As String, id As String, name As String)
        TestDb.Exec(cs, "INSERT INTO Adresse (ID, TYP, BEZ, BEZ1, NACHNAME, VORNAME, STRASSE, PLZ, ORT, LC) VALUES ('" & id & "','P','" & name & "','" & name & "','" & name & "','Hans','Weg 1','8000','Zürich','N')")
    End Sub

    ''' <summary>
    ''' Covers the round trip of a case: the defaults Save fills in, reading through Items, the
    ''' key-based lookups, and upsert behaviour when the same key is saved twice.
    ''' </summary>
    <Fact> Public Sub Geschaeft_Save_Read_IsExisting()
        ' The database starts with only the Pendenz table, so everything checked here has to come
        ' from that one table.
        Dim cs = TestDb.NewDb("Pendenz")
        Assert.Equal("", Fall(cs, "EX", "2024-0001", "Test"))
        Assert.Equal("", Fall(cs, "EX", "2024-0002", "Zweiter"))
        ' Checks the columns the caller never set. ZNR is padded from "0" to "00", STATUS defaults
        ' to N, and JAHR is 2024. Both the ID prefix and Datum1 fall in 2024, so this fact does
        ' not show which of the two JAHR is taken from.
        Dim r = Rows(cs, "SELECT ZNR, STATUS, JAHR FROM Pendenz WHERE ID='2024-0001'")
        Assert.Equal("00", r.Rows(0)("ZNR").ToString.Trim) : Assert.Equal("N", r.Rows(0)("STATUS").ToString.Trim) : Assert.Equal("2024", r.Rows(0)("JAHR").ToString.Trim)
        Dim its As New Geschäft.Items
        ' The filter is a raw SQL condition qualified with the table name Pendenz. The second
        ' argument is passed empty.
        its.Read("Pendenz.ID='2024-0001'", "", cs)
        Assert.Equal("Test", its.List(0).Bezeichnung)
        ' IsExisting accepts the unpadded "0" here, while Bezeichnung and StatusAktuell below are
        ' given "00". The lookup therefore matches the stored "00" either way.
        Assert.True(Geschäft.IsExisting("2024-0002", "0", "EX", cs))
        Assert.False(Geschäft.IsExisting("2024-0003", "0", "EX", cs))
        Assert.Equal("Zweiter", Geschäft.Bezeichnung("2024-0002", "00", "EX", cs))
        Assert.Equal("N", Geschäft.StatusAktuell("2024-0002", "00", "EX", cs))
        ' the case with no ID is refused before anything is written
        Assert.Equal("ID nicht definiert", New Geschäft.Item With {.ZNR = "0", .Bereich = "EX"}.Save("u", cs))
        ' a second save of the same key updates the row
        Assert.Equal("", Fall(cs, "EX", "2024-0001", "Neu"))
        ' Exactly one row after the second save shows that saving an existing key updates the row
        ' instead of inserting a new one.
        Assert.Equal("1", One(cs, "SELECT COUNT(*) FROM Pendenz WHERE ID='2024-0001'"))
        Assert.Equal("Neu", Geschäft.Bezeichnung("2024-0001", "00", "EX", cs))
    End Sub

    ''' <summary>
    ''' Each single-column setter on a case is checked together with its validation message.
    ''' MyInternCode supplies the text that UpdateHandänderung copies into the case.
    ''' </summary>
    <Fact> Public Sub Geschaeft_SingleFieldUpdates()
        Dim cs = TestDb.NewDb("Pendenz", "MyInternCode")
        Fall(cs, "EX", "2024-0001", "Test") : Fall(cs, "EX", "2024-0002", "Zwei")
        ' Date index 2 is written through UpdateDatum and read back through Datum with the same
        ' index. This shows that the index selects the same DATUMn column in both calls.
        Assert.Equal("", Geschäft.UpdateDatum("EX", "2024-0001", "0", 2, "15.03.2024", cs))
        Assert.Equal("15.03.2024", Geschäft.Datum(2, "2024-0001", "00", "EX", cs))
        ' An out-of-range index and an unparseable date are both refused, and each message names
        ' the offending value.
        Assert.Equal("Index 5 für DATUM nicht korrekt", Geschäft.UpdateDatum("EX", "2024-0001", "0", 5, "15.03.2024", cs))
        Assert.Equal("Datum xx nicht korrekt", Geschäft.UpdateDatum("EX", "2024-0001", "0", 1, "xx", cs))
        Assert.Equal("", Geschäft.SetStatus("2024-0002", "0", "EX", "J", cs))
        Assert.Equal("J", Geschäft.StatusAktuell("2024-0002", "00", "EX", cs))
        ' only N, J and A are statuses this call sets
        Geschäft.SetStatus("2024-0002", "0", "EX", "Q", cs)
        Assert.Equal("J", Geschäft.StatusAktuell("2024-0002", "00", "EX", cs))
        ' After a reference ID is set on case 0001, HasReferenzID is true for that case only, and
        ' case 0002 keeps none.
        Assert.Equal("", Geschäft.UpdateReferenzID("2024-0001", "0", "EX", "R9", "BG", cs))
        Assert.True(Geschäft.HasReferenzID("2024-0001", "0", "EX", cs))
        Assert.False(Geschäft.HasReferenzID("2024-0002", "0", "EX", cs))
        ' UpdateHandänderung looks up the code in group HSTBEFREIUNG and stores the code's BEZ
        ' text, not the code itself, in INFO5.
        TestDb.Exec(cs, "INSERT INTO MyInternCode (GRUPPE, ID, BEZ, LC) VALUES ('HSTBEFREIUNG','B1','Erbgang','N')")
        Assert.Equal("", Geschäft.UpdateHandänderung("EX", "2024-0002", "0", 1234.5, "B1", cs))
        Assert.Equal("Erbgang", One(cs, "SELECT INFO5 FROM Pendenz WHERE ID='2024-0002'"))
        ' The doubled apostrophe only escapes the seed SQL. The next assertion expects a single
        ' apostrophe in INFO5, so a text containing a quote passes through UpdateHandänderung
        ' intact.
        TestDb.Exec(cs, "INSERT INTO MyInternCode (GRUPPE, ID, BEZ, LC) VALUES ('HSTBEFREIUNG','B2','Restructuration d''entreprise','N')")
        Assert.Equal("", Geschäft.UpdateHandänderung("EX", "2024-0002", "0", 1234.5, "B2", cs))
        Assert.Equal("Restructuration d'entreprise", One(cs, "SELECT INFO5 FROM Pendenz WHERE ID='2024-0002'"))
        ' With an empty exemption code, the amount 1234.5 still reaches INFO6.
        Assert.Equal("", Geschäft.UpdateHandänderung("EX", "2024-0001", "0", 1234.5, "", cs))
        Assert.Equal(1234.5, CDbl(One(cs, "SELECT INFO6 FROM Pendenz WHERE ID='2024-0001'")))
    End Sub

    ''' <summary>
    ''' Covers the structural operations on a case. Teilen splits off new record numbers and carries
    ''' the parcel links along. Kopieren duplicates a case under a new ID. Delete removes one record
    ''' number with its dependent rows. Rename moves the case and its document folder to a new ID.
    ''' </summary>
    <Fact> Public Sub Geschaeft_Teilen_Kopieren_Rename_Delete()
        ' The dependent tables are created so that split, copy, delete and rename can reach every
        ' table they touch without failing on a missing table.
        Dim cs = TestDb.NewDb("Pendenz", "PendenzAdr", "PendenzPos", "PendenzParz", "PendenzAdrParz", "PendenzJahr", "Notiz")
        Fall(cs, "EX", "2024-0001", "Test") : Fall(cs, "EX", "2024-0002", "Zwei")
        ' A parcel link on record 00 lets the split be checked for copying dependent rows to the
        ' new record.
        TestDb.Exec(cs, "INSERT INTO PendenzParz (BEREICH, FALLID, ZNR, ID, LC) VALUES ('EX','2024-0001','00','P1','N')")
        ' The first split of a case that only has record 00 yields record 01. The new record's
        ' DATUM1 is expected to be today's date, not the original 01.02.2024.
        Dim t = Geschäft.Teilen("EX", "2024-0001", "u", cs)
        Assert.Equal("", t.ErrMsg) : Assert.Equal("01", t.NewZNR)
        Assert.Equal(Date.Today.ToString("dd.MM.yyyy"), One(cs, "SELECT DATUM1 FROM Pendenz WHERE ID='2024-0001' AND ZNR='01'"))
        Assert.Equal("P1", One(cs, "SELECT ID FROM PendenzParz WHERE FALLID='2024-0001' AND ZNR='01'"))
        ' Records 00 and 01 now exist, so the next split yields 02. The numbers are assigned in
        ' sequence with two-digit padding.
        Assert.Equal("02", Geschäft.Teilen("EX", "2024-0001", "u", cs).NewZNR)
        ' a case that does not exist cannot be split
        Assert.Equal("Akte konnte nicht geteilt werden.", Geschäft.Teilen("EX", "2099-0001", "u", cs).ErrMsg)
        ' Kopieren returns an array whose first element is the message. The copy's Bezeichnung is
        ' read back under the new ID to prove the row was duplicated.
        Dim k = Geschäft.Kopieren("EX", "2024-0002", "00", "2024-0009", "u", cs)
        Assert.Equal("", k(0))
        Assert.Equal("Zwei", Geschäft.Bezeichnung("2024-0009", "00", "EX", cs))
        ' Deleting record 01 also removes its parcel link. Record 00 of the same case stays.
        Dim d = Geschäft.Delete("EX", "2024-0001", "01", "", cs)
        Assert.Equal("", d(0))
        Assert.False(Geschäft.IsExisting("2024-0001", "01", "EX", cs))
        Assert.Null(One(cs, "SELECT ID FROM PendenzParz WHERE FALLID='2024-0001' AND ZNR='01'"))
        Assert.True(Geschäft.IsExisting("2024-0001", "00", "EX", cs))
        ' An empty record number is refused, so a delete is never issued against the case without
        ' a record number.
        Assert.Equal("ZNR Fall nicht definiert.", Geschäft.Delete("EX", "2024-0001", "", "", cs)(0))
        ' the case's document folder <PekoPfadDokumente>/EX/2024/<ID> moves along with its files
        Dim docs = Path.Combine(Path.GetTempPath(), "rk3-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(docs, "EX", "2024", "2024-0002"))
        ' The file name starts with the old case ID. After the rename it is expected under the new
        ' folder with the ID prefix replaced, 2024-0002_Brief.txt becoming 2024-0005_Brief.txt.
        File.WriteAllText(Path.Combine(docs, "EX", "2024", "2024-0002", "2024-0002_Brief.txt"), "x")
        Dim p As New gecko.Lib.Karteien.Mandant.CurrentParameter With {.PekoPfadDokumente = docs}
        Dim rn = Geschäft.Rename("EX", "2024-0002", "2024-0005", p, "", cs)
        ' The document path is cleared straight after the call, before the asserts. The parameter
        ' object therefore no longer points at the folder that is deleted further down.
        p.PekoPfadDokumente = ""
        Assert.Equal("", rn(0))
        Assert.True(File.Exists(Path.Combine(docs, "EX", "2024", "2024-0005", "2024-0005_Brief.txt")))
        Assert.False(Directory.Exists(Path.Combine(docs, "EX", "2024", "2024-0002")))
        ' The temporary tree is removed before the database asserts, so a failing database check
        ' does not leave it behind.
        Directory.Delete(docs, True)
        Assert.True(Geschäft.IsExisting("2024-0005", "00", "EX", cs))
        Assert.False(Geschäft.IsExisting("2024-0002", "00", "EX", cs))
    End Sub

    ' Also HeaderItem.Open and its DATUMn/INFOn labels
    <Fact> Public Sub Geschaeft_CreateMail()
        Dim cs = TestDb.NewDb("Pendenz", "PendenzAdr", "Adresse", "HEADERPEN", "KPunkt")
        TestDb.Exec(cs, "INSERT INTO HEADERPEN (BEREICH, HEAD_DATUM1, HEAD_DATUM2, HEAD_DATUM5, HEAD_INFO1, HEAD_INFO3, HEAD_FOLGE1, IDFORMAT, LC) VALUES ('EX','Eingang','Sitzung','Dringend','Antrag','-','01','y','N')")
        ' Info03 is filled although its label is a dash, so the DoesNotContain check below shows
        ' that a dash label suppresses that field in the mail body.
        Dim it As New Geschäft.Item With {.ID = "2024-0001", .ZNR = "0", .Bereich = "EX", .Bezeichnung = "Test", .Datum1 = "01.02.2024", .Datum2 = "03.02.2024", .Option1 = True, .Info01 = "Bau", .Info03 = "nicht gezeigt"}
        Assert.Equal("", it.Save("u", cs))
        Fall(cs, "EX", "2024-0002", "Zwei")
        ' CreateMail returns at least two strings: a subject ending with a space and the case ID,
        ' and a body holding the title and the labelled values.
        Dim m = Geschäft.CreateMail("2024-0001", "00", "EX", cs)
        Assert.EndsWith(" 2024-0001", m(0))
        Assert.Contains("M E L D U N G", m(1)) : Assert.Contains("Test", m(1))
        Assert.Contains("Eingang", m(1)) : Assert.Contains("Sitzung", m(1)) : Assert.Contains("03.02.2024", m(1))
        ' The DATUM5 label is expected in the body although the item sets no Datum5. Option1 is
        ' set on the item, but this fact does not show what produces the line.
        Assert.Contains("Dringend", m(1)) : Assert.Contains("Antrag", m(1))
        Assert.DoesNotContain("nicht gezeigt", m(1))
        Dim m2 = Geschäft.CreateMail("2024-0002", "00", "EX", cs)
        Assert.EndsWith(" 2024-0002", m2(0)) : Assert.Contains("Zwei", m2(1))
        ' without a header for the area there are no labelled lines, only the title
        Fall(cs, "XY", "2024-0003", "Ohne")
        Dim m3 = Geschäft.CreateMail("2024-0003", "00", "XY", cs)
        Assert.Contains("Ohne", m3(1)) : Assert.DoesNotContain("Eingang", m3(1))
    End Sub

    ''' <summary>
    ''' Covers rules that depend only on the area code and lookups in the header and code tables.
    ''' HasRechtsmittel runs before any database is created, so its answer depends on the area code
    ''' alone.
    ''' </summary>
    <Fact> Public Sub Bereichsregeln_und_Nachschlagen()
        Assert.True(Geschäft.HasRechtsmittel("BG"))
        Assert.False(Geschäft.HasRechtsmittel("EX"))
        Dim cs = TestDb.NewDb("MyInternCode", "Pendenz", "HEADERPEN")
        ' The groups are inserted with ID 02 before ID 01. The order asserted below therefore
        ' comes from sorting by ID, not from insertion order.
        TestDb.Exec(cs, "INSERT INTO MyInternCode (GRUPPE, ID, BEZ, LC) VALUES ('REGGRP_EX','02','Finanzen','N')")
        TestDb.Exec(cs, "INSERT INTO MyInternCode (GRUPPE, ID, BEZ, LC) VALUES ('REGGRP_EX','01','Bau','N')")
        Dim g = Geschäft.GetRegistergruppen("EX", cs)
        ' Three entries are two groups plus a leading placeholder "...". BG has no groups and gets
        ' only that placeholder, so the list is never empty.
        Assert.Equal(3, g.Count)
        Assert.Equal("...", CType(g(0), gecko.Lib.Runtime.myItems).strBEZ) : Assert.Equal("Bau", CType(g(1), gecko.Lib.Runtime.myItems).strBEZ)
        Assert.Single(Geschäft.GetRegistergruppen("BG", cs))
        ' RegistergruppenToList has the same layout: index 0 is the placeholder, 1 is Bau and 2 is
        ' Finanzen.
        Assert.Equal("Finanzen", Geschäft.RegistergruppenToList("EX", cs)(2).Value)
        ' IsReferenzTermin compares with the header's FOLGE1..4 (HeaderItem)
        TestDb.Exec(cs, "INSERT INTO HEADERPEN (BEREICH, HEAD_FOLGE1, HEAD_FOLGE2, LC) VALUES ('EX','01','05','N')")
        Dim h As New HeaderItem
        Assert.True(h.Open("EX", cs))
        ' The step "5" is expected to match the header's FOLGE2 "05", so the comparison ignores
        ' the leading zero. "3" matches no FOLGE column and yields an empty string.
        Assert.NotEqual("", Geschäft.IsReferenzTermin("5", h))
        Assert.Equal("", Geschäft.IsReferenzTermin("3", h))
        ' Open returns False when the area has no header row.
        Assert.False(New HeaderItem().Open("BG", cs))
        ' FolgeHasReferenzHeaderPen checks the same HEADERPEN FOLGE columns directly from the
        ' database: "05" is one of them and "07" is not.
        Assert.True(gecko.Lib.Karteien.Verfahrensschritt.FolgeHasReferenzHeaderPen("EX", "05", cs))
        Assert.False(gecko.Lib.Karteien.Verfahrensschritt.FolgeHasReferenzHeaderPen("EX", "07", cs))
    End Sub

    ''' <summary>
    ''' Covers the link between a case and addresses, keyed by area, case ID, record number, group
    ''' letter and address ID.
    ''' </summary>
    <Fact> Public Sub Adressen_Save_GetItem_Delete()
        Dim cs = TestDb.NewDb("Pendenz", "PendenzAdr", "Adresse", "v_land")
        Fall(cs, "EX", "2024-0001", "Test")
        Adresse(cs, "A1", "Muster") : Adresse(cs, "A2", "Meier")
        Assert.Equal("", New Adressen.Item With {.FallBereich = "EX", .FallID = "2024-0001", .FallZNR = "0", .AdressID = "A1", .AdressGruppe = "S"}.Save(False, "u", cs))
        Assert.Equal("", New Adressen.Item With {.FallBereich = "EX", .FallID = "2024-0001", .FallZNR = "0", .AdressID = "A2", .AdressGruppe = "G"}.Save(False, "u", cs))
        ' GetItem needs the group letter as well as the address ID, because one address can be
        ' linked to the same case in several groups.
        Assert.Equal("A1", Adressen.GetItem("EX", "2024-0001", "00", "S", "A1", cs).AdressID)
        Dim its As New Adressen.Items
        ' Read1 takes a raw condition on PendenzAdr plus two further strings, both passed empty
        ' here.
        its.Read1("PendenzAdr.FALLID='2024-0001'", "", "", cs)
        Assert.Equal(2, its.List.Count)
        ' a share whose numerator is above its denominator is refused
        Assert.StartsWith("Eigentumsanteil", New Adressen.Item With {.FallBereich = "EX", .FallID = "2024-0001", .FallZNR = "0", .AdressID = "A3", .AnteilZähler_OLD = 3, .AnteilNenner_OLD = 2}.Save(False, "u", cs))
        Assert.Equal("", Adressen.Delete("EX", "2024-0001", "0", "A2", "G", cs))
        Assert.Null(Adressen.GetItem("EX", "2024-0001", "00", "G", "A2", cs))
        ' After A2 is removed, IdOfAdressen yields the remaining IDs as a quoted, parenthesised
        ' list, ready for an SQL IN clause.
        Assert.Equal("('A1')", Adressen.IdOfAdressen("EX", "2024-0001", "00", cs))
    End Sub

    ''' <summary>
    ''' Covers owner rows in PendenzAdrParz, one per address and parcel, created in bulk through
    ''' Eigentümer.Add.
    ''' </summary>
    <Fact> Public Sub Eigentuemer_Add_Delete()
        Dim cs = TestDb.NewDb("PendenzAdrParz", "Besitzer", "Adresse", "Parzelle")
        Adresse(cs, "A1", "Muster")
        ' The parcel list has three entries, but only two rows are expected, so the empty parcel
        ' ID is skipped.
        Assert.Equal("", Eigentümer.Add("HSV", "2024-0001", "0", "A1", "", {"P1", "P2", ""}, "u", cs))
        Dim r = Rows(cs, "SELECT TYP, ANTEILZAEHLER, ANTEILNENNER, ZNR FROM PendenzAdrParz ORDER BY ID")
        Assert.Equal(2, r.Rows.Count)
        ' The rows default to TYP N, a zero numerator and a record number padded from "0" to "00".
        Assert.Equal("N", r.Rows(0)("TYP").ToString.Trim) : Assert.Equal("0", r.Rows(1)("ANTEILZAEHLER").ToString.Trim) : Assert.Equal("00", r.Rows(0)("ZNR").ToString.Trim)
        ' adding again creates no duplicates
        Assert.Equal("", Eigentümer.Add("HSV", "2024-0001", "0", "A1", "", {"P1"}, "u", cs))
        ' The second Add only repeats P1, so P2 still existing checks that the first call's rows
        ' survive it.
        Assert.True(Eigentümer.IsExisting("HSV", "2024-0001", "00", "A1", "N", "P2", cs))
        Assert.Equal("", Eigentümer.DeleteByParzelle("HSV", "2024-0001", "0", "P2", cs))
        Assert.Equal("1", One(cs, "SELECT COUNT(*) FROM PendenzAdrParz"))
        ' GetItems gives the same single row whether the record number is passed as "00" or "0".
        Assert.Equal(1, Eigentümer.GetItems("HSV", "2024-0001", "00", "N", cs).Rows.Count)
        Assert.Equal(1, Eigentümer.GetItems("HSV", "2024-0001", "0", "N", cs).Rows.Count)
    End Sub

    ''' <summary>
    ''' Parzellen.Add links parcels to a case, copies each parcel's current owners into
    ''' PendenzAdrParz, and keeps a comma-separated parcel summary in the case's INFO3.
    ''' </summary>
    <Fact> Public Sub Parzellen_und_Parzellierung()
        Dim cs = TestDb.NewDb("Pendenz", "PendenzParz", "PendenzParzMut", "PendenzAdrParz", "Besitzer", "ParzRechte", "Adresse", "Parzelle", "Strasse", "Gebaeude", "GebEingang")
        Fall(cs, "HSV", "2024-0001", "Handänderung")
        Adresse(cs, "A1", "Muster") : Adresse(cs, "A2", "Meier")
        TestDb.Exec(cs, "INSERT INTO Parzelle (ID, BEZ, LC) VALUES ('P1','Wiese','N')")
        TestDb.Exec(cs, "INSERT INTO Parzelle (ID, BEZ, LC) VALUES ('P2','Acker','N')")
        ' P1 is owned by A1 with numerator 1 over denominator 2, so the copied owner row should
        ' carry numerator 1.
        TestDb.Exec(cs, "INSERT INTO Besitzer (ID, ID2, ANTEILNENNER, ANTEILZAEHLER, ART, GULTIGBIS, LC) VALUES ('P1','A1',2,1,'ME','-','N')")
        TestDb.Exec(cs, "INSERT INTO Besitzer (ID, ID2, ANTEILNENNER, ANTEILZAEHLER, ART, GULTIGBIS, LC) VALUES ('P2','A2',1,1,'AE','-','N')")
        ' Both flags are True. The fact does not vary them, so which of them triggers the owner
        ' copy is not pinned down here.
        Assert.Equal("", RK.Parzellen.Add("HSV", "2024-0001", "0", {"P1", "P2"}, True, True, "u", cs))
        Assert.Equal("2", One(cs, "SELECT COUNT(*) FROM PendenzParz"))
        Assert.Equal("A1", One(cs, "SELECT ID2 FROM PendenzAdrParz WHERE ID='P1'"))
        Assert.Equal("1", One(cs, "SELECT ANTEILZAEHLER FROM PendenzAdrParz WHERE ID='P1'"))
        ' The summary joins the linked parcel IDs with commas, in the order they were added.
        Assert.Equal("P1,P2", One(cs, "SELECT INFO3 FROM Pendenz WHERE ID='2024-0001'"))
        Assert.True(RK.Parzellen.IsExisting("HSV", "2024-0001", "00", "P2", cs))
        Assert.True(RK.Parzellen.IsExisting("HSV", "2024-0001", "0", "P2", cs))
        ' Deleting P2 with the flag True also removes its owner row and shortens the summary to
        ' start with P1.
        Assert.Equal("", RK.Parzellen.Delete("HSV", "2024-0001", "0", "P2", True, cs))
        Assert.Equal("P1", One(cs, "SELECT ID FROM PendenzParz"))
        Assert.Null(One(cs, "SELECT ID FROM PendenzAdrParz WHERE ID='P2'"))
        Assert.StartsWith("P1", One(cs, "SELECT INFO3 FROM Pendenz WHERE ID='2024-0001'"))
        Assert.Equal("ID (Parzelle) nicht definiert", RK.Parzellen.Delete("HSV", "2024-0001", "0", "", True, cs))
        ' A subdivision row links parent parcel P1 to the new parcel P1a within the case. GetItems
        ' is queried by the parent ID and accepts either form of the record number.
        Dim pm As New Parzellierung.Item With {.FallBereich = "HSV", .FallID = "2024-0001", .FallZNR = "0", .ParzelleID_TOP = "P1", .ParzelleID_SUB = "P1a"}
        Assert.Equal("", pm.Save("u", cs))
        Assert.Equal(1, Parzellierung.GetItems("2024-0001", "00", "P1", cs).Rows.Count)
        Assert.Equal(1, Parzellierung.GetItems("2024-0001", "0", "P1", cs).Rows.Count)
        ' deleting the last parcel clears the summary
        Assert.Equal("", RK.Parzellen.Delete("HSV", "2024-0001", "0", "P1", True, cs))
        Assert.Equal("-", One(cs, "SELECT INFO3 FROM Pendenz WHERE ID='2024-0001'"))
    End Sub

    ''' <summary>
    ''' AddBestattung records a burial from a death case in a grave that belongs to a concession
    ''' case. It links the deceased's address to the concession case as a G address carrying the
    ''' grave number and marks the grave as occupied.
    ''' </summary>
    <Fact> Public Sub Graeber_AddBestattung()
        Dim cs = TestDb.NewDb("Pendenz", "PendenzAdr", "Adresse", "Grab", "GrabKonzession", "v_land")
        Fall(cs, "TO", "2024-0010", "Todesfall Muster") : Fall(cs, "FR", "2024-0020", "Konzession")
        Fall(cs, "TO", "2024-0011", "Todesfall Meier")
        Adresse(cs, "A1", "Muster") : Adresse(cs, "A2", "Meier")
        ' Both graves start with status F. The burial below is expected to change G-13 to B.
        For Each g In {"12", "13"}
            TestDb.Exec(cs, "INSERT INTO Grab (ID, GRABNR, BEZ, STATUS, LC) VALUES ('GID" & g & "','G-" & g & "','Grab " & g & "','F','N')")
        Next
        Assert.Equal("", New Adressen.Item With {.FallBereich = "TO", .FallID = "2024-0010", .FallZNR = "0", .AdressID = "A1", .AdressGruppe = "S"}.Save(False, "u", cs))
        Assert.Equal("", New Adressen.Item With {.FallBereich = "TO", .FallID = "2024-0011", .FallZNR = "0", .AdressID = "A2", .AdressGruppe = "S"}.Save(False, "u", cs))
        ' The death case's S address is the deceased. Its address A1 appears on the concession
        ' case FR in group G, with OBJEKT_ID set to the grave number.
        Assert.Equal("", Gräber.AddBestattung("2024-0010", "00", "2024-0020", "00", "G-12", "01.01.2024", "05.01.2024", "Erd", "u", cs))
        Assert.Equal("", Gräber.AddBestattung("2024-0011", "00", "2024-0020", "00", "G-13", "02.01.2024", "06.01.2024", "Urne", "u", cs))
        Assert.Equal("2", One(cs, "SELECT COUNT(*) FROM PendenzAdr WHERE BEREICH='FR' AND TYP='G'"))
        Assert.Equal("G-12", One(cs, "SELECT OBJEKT_ID FROM PendenzAdr WHERE BEREICH='FR' AND ID='A1'"))
        Assert.Equal("B", One(cs, "SELECT STATUS FROM Grab WHERE GRABNR='G-13'"))
        ' The first date argument ends up as the address's death date.
        Assert.Equal("01.01.2024", One(cs, "SELECT TODESDATUM FROM Adresse WHERE ID='A1'"))
        Assert.Equal(2, Gräber.GetGräber("2024-0020", "00", cs).Count)
        Assert.Equal(2, Gräber.GetKonzessionsverträge(False, cs).Rows.Count)
        ' An unknown grave number is refused before anything is linked.
        Assert.StartsWith("Grab 'G-99' besteht nicht", Gräber.AddBestattung("2024-0010", "00", "2024-0020", "00", "G-99", "", "", "", "u", cs))
        ' the link stays while the grave holds a burial of the case
        Assert.Equal("", Gräber.DeleteGrabReferenz("2024-0020", "00", "GID13", "", cs))
        Assert.Equal(2, Gräber.GetGräber("2024-0020", "00", cs).Count)
        Assert.Equal("", Adressen.Delete("FR", "2024-0020", "00", "A2", "G", cs))
        Assert.Equal("", Gräber.DeleteGrabReferenz("2024-0020", "00", "GID13", "", cs))
        Assert.Equal(1, Gräber.GetGräber("2024-0020", "00", cs).Count)
    End Sub

    ''' <summary>
    ''' Covers yearly tax rows of a case. Each year's open amount is read back by year, and UpdateOP
    ''' also writes the case's INFO8.
    ''' </summary>
    <Fact> Public Sub Steuerregister()
        Dim cs = TestDb.NewDb("Pendenz", "PendenzSteuer")
        Fall(cs, "GGS", "2024-0001", "Steuer")
        For Each j In {"2023", "2024"}
            ' The year 2024 gets an open amount of 100 and 2023 gets 50, so each lookup below can
            ' show that it picks its own year.
            Dim it As New Geschäft.Steuerregister.Item With {.FallBereich = "GGS", .FallID = "2024-0001", .FallZNR = "0", .Jahr = j, .SteuerOP = If(j = "2024", 100, 50)}
            Assert.Equal("", it.Save("u", cs))
        Next
        Assert.Equal(100.0, Geschäft.Steuerregister.GetRegisterInfo("GGS", "2024-0001", "00", "2024", cs).OP)
        Assert.Equal(50.0, Geschäft.Steuerregister.GetRegisterInfo("GGS", "2024-0001", "0", "2023", cs).OP)
        ' A row without a year is refused before any key check on the case ID.
        Assert.Equal("JAHR nicht definiert", New Geschäft.Steuerregister.Item With {.FallBereich = "GGS", .FallID = "x", .FallZNR = "0"}.Save("u", cs))
        Assert.Equal("", Geschäft.Steuerregister.Data.UpdateOP("GGS", "2024-0001", "0", 150, cs))
        Assert.Equal(150.0, CDbl(One(cs, "SELECT INFO8 FROM Pendenz WHERE ID='2024-0001'")))
        Assert.Equal("", Geschäft.Steuerregister.Data.Delete("GGS", "2024-0001", "0", "2023", cs))
        ' After the 2023 row is deleted, the lookup for that year reports an open amount of 0
        ' instead of failing.
        Assert.Equal(0.0, Geschäft.Steuerregister.GetRegisterInfo("GGS", "2024-0001", "00", "2023", cs).OP)
    End Sub

    ''' <summary>
    ''' Covers journal rows: an ID is generated on save and can be found again from area, case and
    ''' record number.
    ''' </summary>
    <Fact> Public Sub Tagebuch()
        Dim cs = TestDb.NewDb("PendenzTagebuch")
        For Each id In {"2024-0001", "2024-0002"}
            Assert.Equal("", New Geschäft.Tagebuch.Item With {.FallBereich = "HSV", .FallID = id, .FallZNR = "0", .Kaufpreis = 500000}.Save("u", cs))
        Next
        ' GetItemID returns an empty string when no row matches, as the last assertion shows after
        ' the delete.
        Dim newID = Geschäft.Tagebuch.Data.GetItemID("2024-0001", "0", "HSV", cs)
        Assert.NotEqual("", newID)
        Dim its As New Geschäft.Tagebuch.Items
        its.Read("", "", cs)
        Assert.Equal(2, its.List.Count)
        ' With no record number set, Save refuses with ZNR nicht definiert.
        Assert.Equal("ZNR nicht definiert", New Geschäft.Tagebuch.Item With {.FallBereich = "HSV", .FallID = "x"}.Save("u", cs))
        Assert.Equal("", Geschäft.Tagebuch.Data.Delete(newID, cs))
        Assert.Equal("", Geschäft.Tagebuch.Data.GetItemID("2024-0001", "0", "HSV", cs))
    End Sub

    ' Pflegekosten.Item New() and New(dr, join)
    <Fact> Public Sub Pflegekosten_und_Pflegestufen()
        Dim cs = TestDb.NewDb("Pendenz", "PendenzAdr", "PendenzPflege", "PendenzPflegeStufen")
        Fall(cs, "PF", "2024-0001", "Heim")
        Assert.Equal("", New Geschäft.Pflegekosten.Item With {.FallBereich = "PF", .FallID = "2024-0001", .FallZNR = "0", .DatumAb = "01.03.2024", .PflegeStufe = 3}.Save("u", cs))
        ' The second period sets no PflegeStufe. The fact only checks the stage of the first
        ' period, so the default is not pinned down.
        Assert.Equal("", New Geschäft.Pflegekosten.Item With {.FallBereich = "PF", .FallID = "2024-0001", .FallZNR = "0", .DatumAb = "01.04.2024"}.Save("u", cs))
        Assert.Equal("DATUM nicht definiert", New Geschäft.Pflegekosten.Item With {.FallBereich = "PF", .FallID = "2024-0001", .FallZNR = "0"}.Save("u", cs))
        Dim its As New Geschäft.Pflegekosten.Items
        its.Read("PendenzPflege.FALLID='2024-0001'", False, "", cs)
        Assert.Equal(2, its.List.Count)
        ' The first period runs from 01.03.2024 to the day before the next start, which is
        ' 31.03.2024, counting 31 days inclusive.
        Assert.Equal("31.03.2024", its.List(0).DatumBis) : Assert.Equal(31, its.List(0).AnzahlTage) : Assert.Equal(3, its.List(0).PflegeStufe)
        ' The last period has no successor. Its 30 days equal the length of April, the month of
        ' its start, which is also reported as the last billing month.
        Assert.Equal(30, its.List(1).AnzahlTage) : Assert.Equal(4, its.List(1).LetzerAbrechnungsMonat)
        ' the Leistungserbringer view joins the case's G address and the case name
        Assert.Equal("", New Adressen.Item With {.FallBereich = "PF", .FallID = "2024-0001", .FallZNR = "0", .AdressID = "H1", .AdressGruppe = "G"}.Save(False, "u", cs))
        Dim j As New Geschäft.Pflegekosten.Items
        ' With True, Read uses the join that adds the case's G address and the case name. H1 has
        ' no Adresse row here, and both periods are still returned.
        j.Read("", True, "", cs)
        Assert.Equal(2, j.List.Count) : Assert.Equal("Heim", j.List(0).FallName)
        ' Both start dates fall in 2024, so the list of years has a single entry.
        Assert.Equal({"2024"}, Geschäft.Pflegekosten.GetJahre("PF", "2024-0001", "00", cs).ToArray())
        Assert.Equal("", New Pflegestufen.Item With {.Leistungserbringer = "H1", .PflegeStufe = 3, .Ansatz = 120.5}.Save("u", cs))
        Assert.Equal("", New Pflegestufen.Item With {.Leistungserbringer = "H1", .PflegeStufe = 4, .Ansatz = 150}.Save("u", cs))
        ' The rate is looked up by provider and stage. Passing Nothing makes the call load the
        ' stage table itself, while the next line passes it in preloaded.
        Assert.Equal(120.5F, Pflegestufen.Pflegeansatz("H1", "3", Nothing, cs))
        Assert.Equal(150.0F, Pflegestufen.Pflegeansatz("H1", "4", Pflegestufen.GetItems(cs), cs))
        ' A stage that matches no row yields a rate of 0 instead of an error.
        Assert.Equal(0.0F, Pflegestufen.Pflegeansatz("H1", "x", Nothing, cs))
    End Sub

    ''' <summary>
    ''' AddAmtsstellen creates a consultation row for each office configured in Baurecht for the
    ''' module and area. A second call adds no duplicates.
    ''' </summary>
    <Fact> Public Sub Vernehmlassung()
        Dim cs = TestDb.NewDb("PendenzVern", "Baurecht", "Adresse")
        Adresse(cs, "AMT1", "Bauamt") : Adresse(cs, "AMT2", "Feuerpolizei")
        For Each a In {"AMT1", "AMT2"}
            ' Baurecht rows with GRUPPE Amtsstelle list the offices for area BG in module PEKO.
            TestDb.Exec(cs, "INSERT INTO Baurecht (MODUL, ID, ID2, GRUPPE, LC) VALUES ('PEKO','BG','" & a & "','Amtsstelle','N')")
        Next
        Assert.Equal("", Geschäft.Vernehmlassung.AddAmtsstellen("PEKO", "BG", "2024-0001", "00", "u", cs))
        Dim r = Rows(cs, "SELECT TYP, VERSAND, RETOUR FROM PendenzVern")
        Assert.Equal(2, r.Rows.Count)
        ' New rows get TYP E and VERSAND N.
        Assert.Equal("E", r.Rows(0)("TYP").ToString.Trim) : Assert.Equal("N", r.Rows(1)("VERSAND").ToString.Trim)
        ' adding the offices again adds no duplicates
        Assert.Equal("", Geschäft.Vernehmlassung.AddAmtsstellen("PEKO", "BG", "2024-0001", "00", "u", cs))
        Assert.Equal(2, Geschäft.Vernehmlassung.GetItems("BG", "2024-0001", "00", "", cs).Rows.Count)
        ' Update writes the sent date into VERSANDT for the office identified by ID.
        Assert.Equal("", Geschäft.Vernehmlassung.Update("BG", "2024-0001", "00", "AMT1", "01.02.2024", "", "ok", "", "u", cs))
        Assert.Equal("01.02.2024", One(cs, "SELECT VERSANDT FROM PendenzVern WHERE ID='AMT1'"))
        Assert.Equal("", Geschäft.Vernehmlassung.Delete("BG", "2024-0001", "00", "AMT2", cs))
        ' An empty contact ID is refused, so this call deletes nothing and the count stays at one.
        Assert.Equal("ID Kontakt nicht definiert.", Geschäft.Vernehmlassung.Delete("BG", "2024-0001", "00", "", cs))
        Assert.Equal("1", One(cs, "SELECT COUNT(*) FROM PendenzVern"))
    End Sub

    ''' <summary>
    ''' Covers claims stored in Inkasso. Each Save assigns an ID that the fact reads back from the
    ''' item to look the claim up and delete it.
    ''' </summary>
    <Fact> Public Sub Inkasso_Forderung()
        Dim cs = TestDb.NewDb("Inkasso", "InkassoPos", "Pendenz")
        Dim ids As New List(Of String)
        For Each f In {"2024-0001", "2024-0002"}
            Dim it As New RK.Inkasso.Forderung.Item With {.ForderungsTyp = "1", .FallID = f, .FallZNR = "0", .FallBEREICH = "IB", .Betrag = "250.00"}
            Assert.Equal("", it.Save("u", cs))
            ' The generated ID is only available on the item after Save, so it is captured here.
            ids.Add(it.ID)
        Next
        Assert.Equal(ids(0), RK.Inkasso.Forderung.GetItemID("IB", "2024-0001", "00", cs))
        ' The record number "0" is stored padded as "00", as on the case tables.
        Assert.Equal("00", One(cs, "SELECT ZNR FROM Inkasso WHERE ID='" & ids(1) & "'"))
        ' A claim with no type is refused before the missing area or record number is checked.
        Assert.Equal("TYP nicht definiert", New RK.Inkasso.Forderung.Item With {.FallID = "x"}.Save("u", cs))
        Assert.Equal("", RK.Inkasso.Basis.UpdateSchritt("2024-0001", "00", "IB", 3, "10.04.2024", "u", cs))
        Dim its As New RK.Inkasso.Forderung.Items
        ' The second argument orders the list by FALLID, so index 1 is case 0002.
        its.Read("BEREICH='IB'", "FALLID", cs)
        Assert.Equal(2, its.List.Count) : Assert.Equal("2024-0002", its.List(1).FallID)
        ' The delete removes the claim from Inkasso and its positions from InkassoPos, which share
        ' the claim's ID.
        Assert.Equal("", RK.Inkasso.Forderung.Delete(ids(0), cs))
        Assert.Null(One(cs, "SELECT ID FROM Inkasso WHERE ID='" & ids(0) & "'"))
        Assert.Null(One(cs, "SELECT ID FROM InkassoPos WHERE ID='" & ids(0) & "'"))
        Assert.Equal("ID nicht definiert", RK.Inkasso.Forderung.Delete("", cs))
    End Sub

    ' updateAufgaben path: HeaderItem.FolgeNrIndex → Pendenz.DATUMn
    <Fact> Public Sub Inkasso_Verfahrensschritte()
        Dim cs = TestDb.NewDb("Inkasso", "InkassoPos", "Pendenz", "KPunkt", "HEADERPEN", "PenAufgabe", "PendenzPos", "PenPos")
        Fall(cs, "IB", "2024-0001", "Forderung", "01.04.2024")
        Dim f As New RK.Inkasso.Forderung.Item With {.ForderungsTyp = "1", .FallID = "2024-0001", .FallZNR = "0", .FallBEREICH = "IB"}
        Assert.Equal("", f.Save("u", cs))
        ' AddEingang takes its date from the case, not from the caller.
        Assert.Equal("", RK.Inkasso.Basis.AddEingang("2024-0001", "00", "IB", "u", cs))
        Assert.Equal("01.04.2024", One(cs, "SELECT DATUM FROM InkassoPos WHERE FOLGE='1'"))
        Assert.Equal("", RK.Inkasso.Basis.UpdateSchritt("2024-0001", "00", "IB", 3, "10.04.2024", "u", cs))
        Assert.Equal("", RK.Inkasso.Basis.UpdateSchritt("2024-0001", "00", "IB", 4, "12.04.2024", "u", cs))
        Assert.Equal("10.04.2024", One(cs, "SELECT DATUM FROM InkassoPos WHERE FOLGE='3'"))
        Assert.Equal("12.04.2024", One(cs, "SELECT DATUM FROM InkassoPos WHERE FOLGE='4'"))
        ' Deleting step 4 leaves steps 1 and 3 in place.
        Assert.Equal("", RK.Inkasso.Basis.DeleteSchritt("2024-0001", "00", "IB", 4, cs))
        Assert.Null(One(cs, "SELECT DATUM FROM InkassoPos WHERE FOLGE='4'"))
        ' A case without a claim has no item ID, so the step cannot be found.
        Assert.Equal("ItemID konnte nicht gelesen werden.", RK.Inkasso.Basis.DeleteSchritt("2099-0001", "00", "IB", 4, cs))
        ' a step that is a header step of the area (HEAD_FOLGE2) also dates Pendenz.DATUM2
        TestDb.Exec(cs, "INSERT INTO HEADERPEN (BEREICH, HEAD_FOLGE1, HEAD_FOLGE2, LC) VALUES ('IB','01','05','N')")
        ' KPunkt links task 56 to procedure step 05. The header lists 05 as FOLGE2, so saving a
        ' step with FolgeNr 56 dates the case's DATUM2, giving the chain 56 to 05 to FOLGE2 to
        ' DATUM2.
        TestDb.Exec(cs, "INSERT INTO KPunkt (MODUL, BEREICH, ID, FOLGE, BEZ, AUFGABE, VERANTW, LC) VALUES ('PEKO','IB','K5','05','Fortsetzung','56','u','N')")
        Dim v As New RK.Inkasso.Verfahren.Item With {.ID = f.ID, .FolgeNr = 56, .Datum = "20.04.2024", .FallID = "2024-0001", .FallZNR = "0", .FallBEREICH = "IB"}
        Assert.Equal("", v.Save(True, "u", cs))
        Assert.Equal("20.04.2024", Geschäft.Datum(2, "2024-0001", "00", "IB", cs))
        ' a step whose procedure step is not a header step dates no Pendenz column
        TestDb.Exec(cs, "INSERT INTO KPunkt (MODUL, BEREICH, ID, FOLGE, BEZ, AUFGABE, VERANTW, LC) VALUES ('PEKO','IB','K7','07','Verwertung','7','u','N')")
        Assert.Equal("", New RK.Inkasso.Verfahren.Item With {.ID = f.ID, .FolgeNr = 7, .Datum = "30.04.2024", .FallID = "2024-0001", .FallZNR = "0", .FallBEREICH = "IB"}.Save(True, "u", cs))
        Assert.Equal(0, Rows(cs, "SELECT ID FROM Pendenz WHERE DATUM1='30.04.2024' OR DATUM2='30.04.2024' OR DATUM3='30.04.2024' OR DATUM4='30.04.2024'").Rows.Count)
        Assert.Equal("30.04.2024", One(cs, "SELECT DATUM FROM InkassoPos WHERE FOLGE='7'"))
    End Sub

    ''' <summary>
    ''' Covers pending deadlines derived from each claim's current step and the fixed rules of the
    ''' step sequence.
    ''' </summary>
    <Fact> Public Sub Inkasso_Fristen()
        Dim cs = TestDb.NewDb("Inkasso", "InkassoPos", "Pendenz")
        ' Next year's dates keep the computed deadline in the future, whatever day the fact runs.
        Dim y = Date.Today.Year + 1
        For Each f In {"2024-0001", "2024-0002"}
            Dim it As New RK.Inkasso.Forderung.Item With {.ForderungsTyp = "1", .FallID = f, .FallZNR = "0", .FallBEREICH = "IB"}
            Assert.Equal("", it.Save("u", cs))
            ' the second claim's current step is Fortsetzungsbegehren: no rule, no row
            Dim stepNr = If(f = "2024-0001", RK.Inkasso.Basis.Schritt.Zahlungsbefehl, RK.Inkasso.Basis.Schritt.Fortsetzungsbegehren)
            ' The claim whose current step is Zahlungsbefehl gets a deadline. The claim on
            ' Fortsetzungsbegehren yields no deadline row.
            Assert.Equal("", New RK.Inkasso.Verfahren.Item With {.ID = it.ID, .FolgeNr = stepNr, .Datum = "03.05." & y, .FallID = f, .FallZNR = "0", .FallBEREICH = "IB"}.Save(False, "u", cs))
        Next
        Dim dt = RK.Inkasso.Basis.GetPendenteFristen("", "", cs)
        Assert.Equal(1, dt.Rows.Count)
        ' Step date 03.05 gives the deadline 23.05, 20 days later. The row names the step that
        ' follows, Fortsetzungsbegehren.
        Assert.Equal("23.05." & y, dt.Rows(0)("DATUM").ToString)
        Assert.Equal("Fortsetzungsbegehren", dt.Rows(0)("BEZ").ToString)
        ' A cutoff of 01.05, before the deadline of 23.05, leaves no row, so only deadlines on or
        ' before the given date are returned.
        Assert.Equal(0, RK.Inkasso.Basis.GetPendenteFristen("", "01.05." & y, cs).Rows.Count)
        ' The next step depends on the kind of procedure: after Betreibungsbegehren it is
        ' Zahlungsbefehl for Pfändung, and 0 for Konkurs.
        Assert.Equal(RK.Inkasso.Basis.Schritt.Zahlungsbefehl, RK.Inkasso.Basis.GetNextStep(RK.Inkasso.Basis.Inkassoverfahren.Pfändung, RK.Inkasso.Basis.Schritt.Betreibungsbegehren))
        Assert.Equal(0, RK.Inkasso.Basis.GetNextStep(RK.Inkasso.Basis.Inkassoverfahren.Konkurs, RK.Inkasso.Basis.Schritt.Betreibungsbegehren))
        ' The debtor type Kapitalgesellschaft gives Konkurs or VerwertungGrundpfand depending on
        ' the third argument.
        Assert.Equal(RK.Inkasso.Basis.Inkassoverfahren.Konkurs, RK.Inkasso.Basis.GetBetreibungsArt("1", RK.Inkasso.Basis.SchuldnerTyp.Kapitalgesellschaft, "1"))
        Assert.Equal(RK.Inkasso.Basis.Inkassoverfahren.VerwertungGrundpfand, RK.Inkasso.Basis.GetBetreibungsArt("1", RK.Inkasso.Basis.SchuldnerTyp.Kapitalgesellschaft, "4"))
    End Sub

    ''' <summary>
    ''' Covers the case file's circulation and journal and the title lookup for each module.
    ''' </summary>
    <Fact> Public Sub Akte_Umlauf_Journal_Title()
        Dim cs = TestDb.NewDb("Akte", "AkteFlow", "AkteJour", "Pendenz", "Inventar")
        Fall(cs, "EX", "2024-0001", "Test")
        ' Circulation positions are numbered from 000 and padded to three digits.
        Assert.Equal("", RK.Akte.AddFlowPos("2024-0001", "00", "EX", "Bauamt", "", "", "u", cs))
        Assert.Equal("", RK.Akte.AddFlowPos("2024-0001", "00", "EX", "Kanzlei", "zur Prüfung", "", "u", cs))
        Dim r = Rows(cs, "SELECT FOLGE FROM AkteFlow ORDER BY FOLGE")
        Assert.Equal("000", r.Rows(0)(0).ToString.Trim) : Assert.Equal("001", r.Rows(1)(0).ToString.Trim)
        Assert.Equal(2, RK.Akte.GetAktenumlauf("EX", "2024-0001", "00", cs).Items.Count)
        Assert.Equal("", RK.Akte.AddJournalEintrag("2024-0001", "00", "EX", "Eingang", "u", cs))
        Assert.Equal(1, RK.Akte.GetJournalItems("EX", "2024-0001", "00", cs).Items.Count)
        ' For module PEKO the title is the case's Bezeichnung, found by ID, record number and
        ' area.
        Assert.Equal("Test", RK.Akte.Title("PEKO", "2024-0001", "00", "EX", "", cs))
        ' ANBU: the record number (ZNR) selects the asset, not the ID
        TestDb.Exec(cs, "INSERT INTO Inventar (ID, ZNR, AREAID, BEZ, LC) VALUES ('I1','00','A','Traktor','N')")
        ' ANBU reads the Inventar row by ID, record number and the fifth argument. The area
        ' argument is empty here.
        Assert.Equal("Traktor", RK.Akte.Title("ANBU", "I1", "00", "", "A", cs))
        ' An unknown module yields an empty title instead of an error.
        Assert.Equal("", RK.Akte.Title("XYZ", "I1", "00", "", "A", cs))
    End Sub

    ''' <summary>
    ''' Covers yearly report entries. The year is derived from the entry's date and is used as the
    ''' key for IsExisting and Delete.
    ''' </summary>
    <Fact> Public Sub Berichtsablage_Save()
        Dim cs = TestDb.NewDb("PendenzJahr")
        For Each d In {"31.12.2023", "31.12.2024"}
            ' The dates 31.12.2023 and 31.12.2024 produce the years 2023 and 2024.
            Assert.Equal("", New Berichtsablage.Item With {.FallBereich = "VM", .FallID = "2024-0001", .FallZNR = "0", .Datum = d}.Save("u", cs))
        Next
        Assert.True(Berichtsablage.IsExisting("VM", "2024-0001", "0", "2023", cs))
        ' An unparseable date is refused, since no year could be derived from it.
        Assert.Equal("DATUM nicht korrekt", New Berichtsablage.Item With {.FallBereich = "VM", .FallID = "2024-0001", .FallZNR = "0", .Datum = "x"}.Save("u", cs))
        Dim its As New Berichtsablage.Items
        its.Read("FALLID='2024-0001'", "JAHR", cs)
        Assert.Equal(2, its.List.Count) : Assert.Equal("2024", its.List(1).Jahr)
        Assert.Equal("", Berichtsablage.Delete("VM", "2024-0001", "0", "2023", cs))
        Assert.False(Berichtsablage.IsExisting("VM", "2024-0001", "0", "2023", cs))
    End Sub

    ''' <summary>
    ''' Covers notes keyed by module, group, ID, second ID and date, and the per-case counts read
    ''' from them.
    ''' </summary>
    <Fact> Public Sub Notizen_Save()
        Dim cs = TestDb.NewDb("Notiz")
        For Each d In {"01.02.2024", "02.02.2024"}
            Assert.Equal("", New Notizen.Item With {.ModulID = "PEKO", .Gruppe = "Pendenz", .ID = "2024-0001", .ID2 = "EX", .Datum = d, .Notiz = "Notiz " & d}.Save1("u", "", cs))
        Next
        ' A note without a date is refused, since the date is part of its key.
        Assert.Equal("DATUM nicht definiert", New Notizen.Item With {.ModulID = "PEKO", .Gruppe = "Pendenz", .ID = "2024-0001", .ID2 = "EX"}.Save1("u", "", cs))
        Dim c As New Notizen.AbfrageItemsCount
        ' SetItems_ForWindows loads the counts, and the indexer then returns 0 for a pair with no
        ' notes instead of failing.
        c.SetItems_ForWindows("PEKO", "EX", "", cs)
        Assert.Equal(2, c("2024-0001", "EX"))
        Assert.Equal(0, c("2024-0002", "EX"))
        Assert.Equal(2, Notizen.GetItems_ForWindows("PEKO", "2024-0001", "EX", "", cs).Rows.Count)
        Dim its As New Notizen.Items("PEKO")
        its.Read("ID='2024-0001'", "", cs)
        Assert.Equal(2, its.List.Count)
        ' The delete is keyed by the date, so only the 01.02.2024 note goes and one remains.
        Assert.Equal("", Notizen.Delete("PEKO", "Pendenz", "2024-0001", "EX", "01.02.2024", "", cs))
        Assert.Equal(1, Notizen.GetItems_ForWindows("PEKO", "2024-0001", "EX", "", cs).Rows.Count)
    End Sub

    ''' <summary>
    ''' Covers agenda lists and their items, ordered by ViewOrder.
    ''' </summary>
    <Fact> Public Sub Traktanden_Add()
        Dim cs = TestDb.NewDb("TraktandenKopf", "TraktandenPos", "Pendenz")
        Fall(cs, "EX", "2024-0001", "Erstes") : Fall(cs, "EX", "2024-0002", "Zweites")
        Assert.Equal("", Traktanden.Liste.Add("PEKO", "EX", "TL1", "Sitzung 1", "01.02.2024", "u", cs))
        ' A list without a title is refused even though the ID is also empty.
        Assert.Equal("BEZ nicht definiert", Traktanden.Liste.Add("PEKO", "EX", "", "", "01.02.2024", "u", cs))
        Assert.Equal("Sitzung 1", Traktanden.Liste.Titel("TL1", cs))
        ' Case 0001 gets order 5 and case 0002 gets order 2, so sorting by order puts 0002 first.
        Dim vo = New Integer() {5, 2}
        For i = 0 To 1
            Dim it As New Traktanden.Item With {.ModulID = "PEKO", .TraktandenListeID = "TL1", .Bereich = "EX", .FallID = "2024-000" & (i + 1), .FallZNR = "00", .ViewOrder = vo(i)}
            Assert.Equal("", it.Save("u", cs))
        Next
        Dim its As New Traktanden.Items
        its.ReadAndSort("TL1", cs)
        Assert.Equal(2, its.List.Count)
        Assert.Equal(2, its.List(0).ViewOrder) : Assert.Equal("2024-0002", its.List(0).FallID)
        ' The item with order 5 gets order 1 and moves to the top on the next sorted read.
        Assert.Equal("", Traktanden.UpdateViewOrder(its.List(1).ID, "1", cs))
        Dim its2 As New Traktanden.Items
        its2.ReadAndSort("TL1", cs)
        Assert.Equal("2024-0001", its2.List(0).FallID)
        ' The item is deleted by its generated ID, which is only known from the list read back.
        Assert.Equal("", Traktanden.Delete(its2.List(0).ID, cs))
    End Sub
End Class
