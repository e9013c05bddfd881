' Karteien part B (JOBS.md KB1–KB19): business cases, graves, owners, codes, calendars, cantons,
' contacts, cost centres, countries and service types, each through the library's own classes
' against the SQL Server stand-in.
Imports gecko.Lib.Karteien

Public Class KarteienBTests
    Private Const U As String = "tester"

    Private Shared Function Q(cs As String, sql As String) As String
        Using c As New System.Data.SqlClient.SqlConnection(gecko.Lib.Data.Db.RemoveProviderFromConnectString(cs))
            c.Open()
            Using cmd As New System.Data.SqlClient.SqlCommand(sql, c)
                Dim v = cmd.ExecuteScalar()
                Return If(v Is Nothing OrElse IsDBNull(v), Nothing, Convert.ToString(v))
            End Using
        End Using
    End Function

    ' ---------------------------------------------------------------- KB1 Geschäft
    <Fact> Public Sub KB1_Geschaeft_SaveRenameDelete()
        Dim cs = TestDb.NewDb("Stamm", "QmsPendenz")
        Assert.Equal("", New Geschäft With {.ID = "G1", .Bezeichnung = "Test"}.Save(U, cs))
        Assert.Equal("", New Geschäft With {.ID = "G3"}.Save(U, cs))
        Assert.Equal("ID nicht definiert", New Geschäft With {.ID = "-"}.Save(U, cs))
        Assert.Equal("Test", Geschäft.GetGeschäft1("G1", cs)("BEZ").ToString())
        Assert.Equal("-", Q(cs, "SELECT GULTIGBIS FROM Stamm WHERE ID='G3' AND TYP='B'"))
        Assert.True(Geschäft.IsExisting("G3", cs))
        TestDb.Exec(cs, "INSERT INTO QmsPendenz (ID, GENR, LC) VALUES ('Q1','G1','N')")
        Assert.Contains("besteht bereits", Geschäft.Rename("G1", "G3", cs)(0))
        Assert.Equal({"", ""}, Geschäft.Rename("G1", "G2", cs))
        Assert.Equal("G2", Q(cs, "SELECT GENR FROM QmsPendenz WHERE ID='Q1'"))
        Assert.Contains("Referenzen vorhanden", Geschäft.Delete("G2", cs)(0))
        Assert.Equal({"", ""}, Geschäft.Delete("G3", cs))
        Assert.Equal("1", Q(cs, "SELECT COUNT(*) FROM Stamm"))
    End Sub

    ' ---------------------------------------------------------------- KB2–KB4 Grab
    Private Shared Function GrabDb() As String
        Dim cs = TestDb.NewDb("Grab", "MyInternCode", "PendenzAdr", "Pendenz", "GrabKonzession")
        Dim ef As New InternCode.Item With {.Gruppe = "GRABART", .ID = "EF", .Bezeichnung = "Erdgrab", .Option1 = "20", .Option2 = "n"}
        Assert.Equal("", ef.Save(U, cs))
        For Each nr In {"12", "13"}
            Dim g As New Grab.Item With {.GrabNr = nr, .GrabartID = "EF", .Sektor = "A", .Reihe = 3,
                                         .KoordinateX = "2123" & nr & ".5", .KoordinateY = "6480" & nr & ".25"}
            Assert.Equal("", g.Save(U, cs))
            Assert.Equal(36, g.ID.Length)
        Next
        Return cs
    End Function

    <Fact> Public Sub KB2_Grab_SaveFindStatusDelete()
        Dim cs = GrabDb()
        Dim g12 = Grab.GetItemByGrabNr("12", cs)
        Assert.Equal("Erdgrab", g12.GrabartName)
        Assert.Equal(Grab.Status.Frei, g12.Status)
        Assert.Equal(20, g12.Grabruhe)
        Assert.Equal("N", Q(cs, "SELECT OPTION2 FROM MyInternCode WHERE ID='EF'"))
        Assert.Equal("", New Grab.Item With {.GrabNr = "14", .GrabartID = "XX"}.Save(U, cs))
        Assert.Null(Grab.GetItemByGrabNr("14", cs))
        Dim all As New Grab.Items : all.Read("", "", cs)
        Assert.Equal(3, all.at.Count)
        Assert.Equal("", Grab.SetStatus(g12.ID, Grab.Status.Besetzt, cs))
        Assert.Equal("", Grab.SetStatus(g12.ID, Grab.Status.Frei, cs))
        Assert.Equal("B", Grab.CurrentStatus(g12.ID, cs))
        ' saving an existing item edits the row instead of adding one
        g12.Notizen = "Linde" : Assert.Equal("", g12.Save(U, cs))
        Assert.Equal("Linde", Grab.GetItemById(g12.ID, cs).Notizen)
        TestDb.Exec(cs, "INSERT INTO PendenzAdr (BEREICH, FALLID, ZNR, ID, TYP, OBJEKT_ID, LC) VALUES ('FR','F1','01','A1','G','12','N')")
        Assert.Contains("Referenzen vorhanden", Grab.Delete(g12.ID, cs)(0))
        Dim id13 = Grab.ID("13", cs)
        TestDb.Exec(cs, "INSERT INTO GrabKonzession (ID, GRAB_ID, LC) VALUES ('K1','" & id13 & "','N')")
        Assert.Equal({"", ""}, Grab.Delete(id13, cs))
        Assert.Equal("0", Q(cs, "SELECT COUNT(*) FROM GrabKonzession"))
        Assert.False(Grab.IsExisting("13", cs))
        Assert.Equal("Grab-Nr. konnte nicht ermittelt werden.", Grab.Delete("nix", cs)(0))
    End Sub

    <Fact> Public Sub KB2_Grab_Rename()
        Dim cs = GrabDb()
        Dim id12 = Grab.ID("12", cs)
        TestDb.Exec(cs, "INSERT INTO PendenzAdr (BEREICH, FALLID, ZNR, ID, TYP, OBJEKT_ID, LC) VALUES ('TO','T1','01','A1','S','12','N')")
        Assert.Contains("besteht bereits", Grab.Rename(id12, "13", "12", cs)(0))
        Assert.Equal({"", ""}, Grab.Rename(id12, "12a", "12", cs))
        Assert.Equal("12a", Grab.GrabNr(id12, cs))
        Assert.Equal("12a", Q(cs, "SELECT OBJEKT_ID FROM PendenzAdr"))
    End Sub

    <Fact> Public Sub KB3_Grab_Neuzuteilung()
        Dim cs = GrabDb()
        Dim id12 = Grab.ID("12", cs), id13 = Grab.ID("13", cs)
        TestDb.Exec(cs, "UPDATE Grab SET STATUS='B', BEZ='Muster Hans' WHERE GRABNR='12'")
        TestDb.Exec(cs, "INSERT INTO Pendenz (BEREICH, ID, ZNR, LC) VALUES ('FR','F1','01','N')")
        TestDb.Exec(cs, "INSERT INTO PendenzAdr (BEREICH, FALLID, ZNR, ID, TYP, OBJEKT_ID, LC) VALUES ('FR','F1','01','A1','G','12','N')")
        TestDb.Exec(cs, "INSERT INTO PendenzAdr (BEREICH, FALLID, ZNR, ID, TYP, OBJEKT_ID, LC) VALUES ('FR','F1','01','A2','G','12','N')")
        TestDb.Exec(cs, "INSERT INTO GrabKonzession (ID, GRAB_ID, FALLID, ZNR, LC) VALUES ('K1','" & id12 & "','F1','01','N')")
        Assert.Contains("nicht korrekt gelesen", Grab.Neuzuteilung("F1", "01", "A9", id13, "13", cs)(0))
        Assert.Equal({"", ""}, Grab.Neuzuteilung("F1", "01", "A1", id13, "13", cs))
        Assert.Equal("13", Q(cs, "SELECT OBJEKT_ID FROM PendenzAdr WHERE ID='A1'"))
        Assert.Equal("12", Q(cs, "SELECT OBJEKT_ID FROM PendenzAdr WHERE ID='A2'"))
        Assert.Equal(id13, Q(cs, "SELECT GRAB_ID FROM GrabKonzession"))
        Assert.Equal("F|-", Q(cs, "SELECT STATUS + '|' + BEZ FROM Grab WHERE GRABNR='12'"))
        Assert.Equal("B|Muster Hans|Bisher Grab-Nr. 12", Q(cs, "SELECT STATUS + '|' + BEZ + '|' + NOTIZ FROM Grab WHERE GRABNR='13'"))
    End Sub

    <Fact> Public Sub KB4_Grab_KoordinatenUndGrabesruhe()
        Dim cs = GrabDb()
        Assert.Equal("", Grab.SetKoordinates("12", "10,20", "30,40", cs))
        Assert.Equal("", Grab.SetKoordinates("13", "50,60", "", cs))
        Assert.Equal({"10,20", "30,40"}, Grab.GetKoordinates("12", cs))
        Assert.Equal({"50,60", ""}, Grab.GetKoordinates("13", cs))
        Assert.Equal("Grab ID konnte nicht ermittelt werden.", Grab.SetKoordinates("99", "1,1", "2,2", cs))
        Assert.Equal("", Grab.DeleteKoordinates("12", cs))
        Assert.Equal("-|-", Q(cs, "SELECT KODTOP + '|' + KODBOTTOM FROM Grab WHERE GRABNR='12'"))
        Assert.Equal({"", ""}, Grab.GetKoordinates("12", cs))
        ' X 212312.5 / 212313.5 and Y 648012.25 / 648013.25, in metres * 1000 minus the offsets
        Dim mm = Grab.GetKoordinatesMinMax("A", New Mandant.CurrentParameter(), cs)
        Assert.Equal(New Long() {312500, 313500, 12250, 13250}, mm)
        Assert.Equal(20, Grab.GetGrabesruhe("12", cs))
        Assert.Equal(0, Grab.GetGrabesruhe("99", cs))
    End Sub

    ' ---------------------------------------------------------------- KB5–KB7 Grundeigentümer
    Private Shared Function EigentumDb() As String
        Dim cs = TestDb.NewDb("Besitzer", "ParzRechte", "Adresse", "Parzelle")
        TestDb.Exec(cs, "INSERT INTO Parzelle (ID, BEZ, HAUSNR, PARZNR, LC) VALUES ('P1','Dorfstrasse','5',101,'N')")
        TestDb.Exec(cs, "INSERT INTO Parzelle (ID, BEZ, HAUSNR, PARZNR, LC) VALUES ('P9','Weg','1',109,'N')")
        For Each a In {"A1|Muster Hans", "A2|Meier Anna", "A3|Alt Otto", "B1|Käufer Karl", "B2|Käufer Klara"}
            Dim p = a.Split("|"c)
            TestDb.Exec(cs, "INSERT INTO Adresse (ID, BEZ1, STRASSE, PLZ, ORT, LC) VALUES ('" & p(0) & "','" & p(1) & "','Gasse 1','6000','Luzern','N')")
        Next
        TestDb.Exec(cs, "INSERT INTO Besitzer (ID, ID2, ANTEILZAEHLER, ANTEILNENNER, ART, GULTIGVON, GULTIGBIS, LC) VALUES ('P1','A1',1,2,'Miteigentum1','01.01.2010','-','N')")
        TestDb.Exec(cs, "INSERT INTO Besitzer (ID, ID2, ANTEILZAEHLER, ANTEILNENNER, ART, GULTIGVON, GULTIGBIS, LC) VALUES ('P1','A2',1,2,'Miteigentum1','01.01.2010','-','N')")
        TestDb.Exec(cs, "INSERT INTO Besitzer (ID, ID2, ART, GULTIGVON, GULTIGBIS, SORTBIS, LC) VALUES ('P1','A3','Alleineigentum','01.01.1990','31.12.2009','2009.12.31','N')")
        TestDb.Exec(cs, "INSERT INTO Besitzer (ID, ID2, ART, GULTIGVON, GULTIGBIS, LC) VALUES ('P9','A1','Alleineigentum','01.01.2010','-','N')")
        TestDb.Exec(cs, "INSERT INTO ParzRechte (ID, PARZELLE_ID, UEBER_ID, UNTER_ID, ADRESSE_ID, ANTEILZAEHLER, ANTEILNENNER, LC) VALUES ('R1','P1','P1','P9','A1',1,4,'N')")
        Return cs
    End Function

    <Fact> Public Sub KB5_Grundeigentuemer_Read()
        Dim cs = EigentumDb()
        Dim items As New Grundeigentümer.Items
        items.Read("P1", False, "", cs)
        Assert.Equal(3, items.au.Count)
        Assert.Equal({"Meier Anna", "Muster Hans"}, {items.au(0).EigentümerName, items.au(1).EigentümerName}.OrderBy(Function(s) s).ToArray())
        Assert.Equal("1/2", items.au(0).EigentümerAnteil)
        Assert.Equal("Dorfstrasse 5", items.au(0).ObjektAdresse)
        Assert.Equal("Gasse 1, 6000 Luzern", items.au(0).EigentümerAdresse)
        Assert.True(items.au(2).HatGrundstückRechte)
        Assert.Equal("1/4 an Nr. P1", items.au(2).AnteilGrundstückAn)
        Dim inRange As New Grundeigentümer.Items
        inRange.Read("('P1','P9')", True, "A1", cs)
        Assert.Equal(3, inRange.au.Count)
        Dim e As New Grundeigentümer.Eigentümer.Items
        e.Read(False, "Besitzer.ID='P1'", cs)
        Assert.Equal(3, e.av.Count)
        Assert.Equal(2, Grundeigentümer.Eigentümer.GetEigentümer("P1", cs).Rows.Count)
        Assert.True(Grundeigentümer.Eigentümer.IsExisting("P1", "A3", cs, True))
        Assert.False(Grundeigentümer.Eigentümer.IsExisting("P1", "A3", cs))
        Assert.True(Grundeigentümer.Rechte.HasItems("P1", cs))
        Assert.False(Grundeigentümer.Rechte.HasItems("P9", cs))
        Assert.Equal("P1->P9", Grundeigentümer.Rechte.GetRechteStruktur1("P9", "A1", cs))
    End Sub

    <Fact> Public Sub KB6_Grundeigentuemer_Change()
        Dim cs = EigentumDb()
        Assert.Equal("", Grundeigentümer.Eigentümer.ChangeEigentümer("P1", "B1", "A1", "F1", "1", "01.03.2024", 2, 1, "Miteigentum1", U, cs))
        Assert.Equal("01.03.2024|2024.03.01|F1|01|HSV", Q(cs, "SELECT GULTIGBIS + '|' + SORTBIS + '|' + FALLID + '|' + ZNR + '|' + BEREICH FROM Besitzer WHERE ID2='A1' AND ID='P1'"))
        Assert.Equal("1/2|01.03.2024|-", Q(cs, "SELECT CAST(ANTEILZAEHLER AS varchar(5)) + '/' + CAST(ANTEILNENNER AS varchar(5)) + '|' + GULTIGVON + '|' + GULTIGBIS FROM Besitzer WHERE ID2='B1'"))
        Assert.Equal("", Grundeigentümer.Eigentümer.ChangeEigentümer({"P1", ""}, "B2", "A2", "F1", "1", "kein Datum", 2, 1, "Miteigentum1", U, cs))
        Dim owners = Grundeigentümer.Eigentümer.GetEigentümer("P1", cs)
        Assert.Equal({"B1", "B2"}, owners.Rows.Cast(Of DataRow).Select(Function(r) r("ID2").ToString()).OrderBy(Function(s) s).ToArray())
        Assert.Equal(Date.Today.ToString("dd.MM.yyyy"), Q(cs, "SELECT GULTIGBIS FROM Besitzer WHERE ID2='A2'"))
        Assert.Equal("", Grundeigentümer.Eigentümer.ChangeEigentum("P1", "B2", "F2", "2", 3, 2, "Gesamteigentum1", U, cs))
        Assert.Equal("Gesamteigentum1|3|02", Q(cs, "SELECT ART + '|' + CAST(ANTEILNENNER AS varchar(5)) + '|' + ZNR FROM Besitzer WHERE ID2='B2'"))
        Assert.Equal("", Grundeigentümer.Eigentümer.SetInaktiv("P1", "B2", "31.12.2024", cs))
        Assert.Equal("2024.12.31", Q(cs, "SELECT SORTBIS FROM Besitzer WHERE ID2='B2'"))
        Assert.Equal("", Grundeigentümer.Eigentümer.SetAktiv("P1", "B2", "31.12.2024", cs))
        Assert.Equal("-", Q(cs, "SELECT GULTIGBIS FROM Besitzer WHERE ID2='B2'"))
        ' a share above one is not stored; an item without parcel is refused
        Dim it As New Grundeigentümer.Eigentümer.Item With {.ParzelleID = "P9", .EigentümerID = "B1", .AnteilZähler = 3, .AnteilNenner = 2}
        Assert.Equal("", it.Save(U, cs))
        Assert.Equal("0", Q(cs, "SELECT ANTEILZAEHLER FROM Besitzer WHERE ID='P9' AND ID2='B1'"))
        Assert.Equal("Besitzer: ID Parzelle nicht definiert", New Grundeigentümer.Eigentümer.Item With {.EigentümerID = "B1"}.Save(U, cs))
        Dim re As New Grundeigentümer.Rechte.Item With {.ParzelleID = "P1", .ParzelleÜber_ID = "P1", .ParzelleUnter_ID = "P1", .AdressID = "B1", .AnteilZähler = 1, .AnteilNenner = 3}
        Assert.Equal("", re.Save(U, cs))
        re.AnteilZähler = 4
        Assert.StartsWith("Eigentumsanteil: Zähler grösser als Nenner", re.Save(U, cs))
        Assert.Equal("2", Q(cs, "SELECT COUNT(*) FROM ParzRechte"))
        TestDb.Exec(cs, "UPDATE Besitzer SET ART='Ansprechpartner' WHERE ID='P1' AND ID2='A3'")
        Assert.Equal("", Grundeigentümer.Eigentümer.DeleteItems("P1", cs))
        Assert.Equal("A3", Q(cs, "SELECT ID2 FROM Besitzer WHERE ID='P1'"))
        Assert.Equal("1", Q(cs, "SELECT COUNT(*) FROM ParzRechte"))
        Assert.Equal("Besitzer: Parzelle ID nicht definiert.", Grundeigentümer.Eigentümer.Delete("", "A1", "-", cs)(0))
        Assert.Equal({"", ""}, Grundeigentümer.Eigentümer.Delete("P9", "A1", "", cs))
        Assert.Equal("1", Q(cs, "SELECT COUNT(*) FROM Besitzer WHERE ID='P9'"))
    End Sub

    <Fact> Public Sub KB7_Grundeigentuemer_Eigentumsarten()
        Assert.Equal("Miteigentum1", Grundeigentümer.GetEigentumsart("NEST", "20"))
        Assert.Equal("Gesamteigentum2", Grundeigentümer.GetEigentumsart("NEST", "51"))
        Assert.Equal("Alleineigentum", Grundeigentümer.GetEigentumsart("NSP", "AlleinEigentum"))
        Assert.Equal("", Grundeigentümer.GetEigentumsart("NEST", "99"))
        Assert.Equal("", Grundeigentümer.GetEigentumsart("GemoWin", ""))
        Dim l = Grundeigentümer.EigentumsartenToList()
        Assert.Equal(17, l.Count)
        Assert.Equal("Selektioniere...", l(0).Value)
        Assert.Equal("subj. dingl. Miteigentum", Grundeigentümer.EigentumsartBezeichnung("MiteigentumSubjDingl"))
        Assert.Equal("1/2", Grundeigentümer.FormatAnteil("1", "2"))
        Assert.Equal("", Grundeigentümer.FormatAnteil("0", "2"))
    End Sub

    ' ---------------------------------------------------------------- KB8 Handbuch
    <Fact> Public Sub KB8_Handbuch_SaveContentRenameDelete()
        Dim cs = TestDb.NewDb("Portal_Handbuch", "QmsPendenz")
        Dim root = Path.Combine(Path.GetTempPath(), "kb8_" & Guid.NewGuid().ToString("N")) & "/"
        Directory.CreateDirectory(root & "src")
        Dim src = root & "src/a.pdf"
        Dim bytes = System.Text.Encoding.ASCII.GetBytes("%PDF-1.4 Weisung")
        File.WriteAllBytes(src, bytes)
        Dim params As New Mandant.CurrentParameter With {.PathDokumente = root}
        Dim h1 As New Handbuch.Item With {.ID = "H1", .Bezeichnung = "Weisung", .URL = src, .FileSize = bytes.Length, .FileContent = bytes}
        Assert.Equal("", h1.Save(params, True, U, "", cs))
        Assert.Equal("", New Handbuch.Item With {.ID = "H2", .Hauptdokument = "H1"}.Save(params, False, U, "", cs))
        Assert.Equal("ID nicht definiert", New Handbuch.Item With {.ID = "--"}.Save(params, False, U, "", cs))
        Assert.Equal("DOKUMENT|p1|" & Date.Today.ToString("dd.MM.yyyy"), Q(cs, "SELECT STUFE + '|' + GRUPPE + '|' + AUSGABE FROM Portal_Handbuch WHERE ID='H1'"))
        Assert.Equal(2, Handbuch.GetDokumente("", cs).Rows.Count)
        Assert.Equal(1, Handbuch.GetAnschlussdokumente(False, cs).Rows.Count)
        Dim c = Handbuch.GetDocumentContent("H1", cs)
        Assert.Equal(bytes, CType(c("Content"), Byte()))
        Assert.Equal("pdf", c("ContentType").ToString().TrimStart("."c).ToLower())
        Assert.True(Gecko.Lib.Runtime.Umgebung.FileExists(params.PathDokumente & "H1\a.pdf"))
        TestDb.Exec(cs, "INSERT INTO QmsPendenz (ID, GENR, GEBEREICH, MODUL, LC) VALUES ('Q1','H1','DOCS','QMS','N')")
        Assert.Contains("besteht bereits", Handbuch.Rename("H2", "H1", params, cs)(0))
        Assert.Equal({"", ""}, Handbuch.Rename("H3", "H1", params, cs))
        Assert.Equal("H3", Q(cs, "SELECT REFID FROM Portal_Handbuch WHERE ID='H2'"))
        Assert.Equal("H3", Q(cs, "SELECT GENR FROM QmsPendenz"))
        Assert.Equal("Weisung", Handbuch.Bezeichnung("H3", cs))
        Assert.True(Gecko.Lib.Runtime.Umgebung.FileExists(params.PathDokumente & "H3\a.pdf"))
        Assert.Equal({"", ""}, Handbuch.Delete("H3", params, cs))
        Assert.False(Handbuch.IsExisting("H3", cs))
        Assert.Equal("0", Q(cs, "SELECT COUNT(*) FROM QmsPendenz"))
        Assert.False(Gecko.Lib.Runtime.Umgebung.DirectoryExists(params.PathDokumente & "H3\"))
        Dim items As New Handbuch.Items : items.Read("", "", cs)
        Assert.Equal("H2", items.aw(0).ID)
        Directory.Delete(root, True)
    End Sub

    ' ---------------------------------------------------------------- KB9–KB11 InternCode
    <Fact> Public Sub KB9_InternCode_AddListFind()
        Dim cs = TestDb.NewDb("MyInternCode")
        Assert.Equal("", InternCode.Add("BUCHJ", "2025", U, cs))
        Assert.Equal("", InternCode.Add("BUCHJ", "2026", U, cs))
        Assert.Equal("ID nicht definiert", InternCode.Add("BUCHJ", "", U, cs))
        Assert.Equal({"2025", "2026"}, InternCode.ToList("BUCHJ", cs).Select(Function(p) p.Key).ToArray())
        Assert.Equal("Buchungsjahr 2026", InternCode.ToList("BUCHJ", cs, True)(2).Value)
        Assert.Equal(2, InternCode.Buchungsjahre(cs).Count)
        Dim it = InternCode.FindItem("BUCHJ", "2025", cs)
        Assert.Equal("J", it.Option1)
        Assert.Null(InternCode.FindItem("BUCHJ", "1999", cs))
        ' an expired code stays in the table but drops out of the list
        it.GültigBis = "31.12.2000" : Assert.Equal("", it.Save(U, cs))
        Assert.Equal({"2026"}, InternCode.ToList("BUCHJ", cs).Select(Function(p) p.Key).ToArray())
        Assert.Equal(2, InternCode.GetCodes("BUCHJ", cs).Rows.Count)
        Assert.Null(InternCode.GetCodes("-", cs))
        Assert.True(InternCode.IsExisting("BUCHJ", "2026", cs))
        Assert.Equal("Buchungsjahr 2026", InternCode.Bezeichnung("BUCHJ", "2026", cs))
        Assert.Equal("Datensatz 2026 besteht bereits.", New InternCode.Item With {.Gruppe = "BUCHJ", .ID = "2026"}.IsAdded(cs))
    End Sub

    <Fact> Public Sub KB10_InternCode_RenameDelete()
        Dim cs = TestDb.NewDb("MyInternCode", "Grab", "Stamm", "QmsPendenz")
        Assert.Equal("", New InternCode.Item With {.Gruppe = "GRABART", .ID = "EF"}.Save(U, cs))
        Assert.Equal("", New InternCode.Item With {.Gruppe = "GRABART", .ID = "UR"}.Save(U, cs))
        Assert.Equal("", New Grab.Item With {.GrabNr = "12", .GrabartID = "EF"}.Save(U, cs))
        Assert.Equal("Datensatz UR besteht bereits.", InternCode.Rename("GRABART", "EF", "UR", cs)(0))
        Assert.Equal({"", ""}, InternCode.Rename("GRABART", "EF", "EF2", cs))
        Assert.Equal("EF2", Q(cs, "SELECT GRABART FROM Grab"))
        Assert.Contains("Referenzen vorhanden", InternCode.Delete("GRABART", "EF2", cs)(0))
        Assert.Equal({"", ""}, InternCode.Delete("GRABART", "UR", cs))
        Assert.False(InternCode.IsExisting("GRABART", "UR", cs))
        ' QBETREFF: a Stamm case (TYP F) holding the code in GRUPPE4 blocks the delete
        Assert.Equal("", InternCode.Add("QBETREFF", "B1", U, cs))
        TestDb.Exec(cs, "INSERT INTO Stamm (TYP, ID, GRUPPE4, LC) VALUES ('F','X1','B1','N')")
        Assert.Contains("Referenzen vorhanden", InternCode.Delete("QBETREFF", "B1", cs)(0))
        TestDb.Exec(cs, "UPDATE Stamm SET TYP='K'")
        Assert.Equal({"", ""}, InternCode.Delete("QBETREFF", "B1", cs))
        Assert.Equal("", InternCode.Add("LANDCD", "CH", U, cs))
        Assert.Equal("", InternCode.CleanUp(cs))
        Assert.False(InternCode.IsExisting("LANDCD", "CH", cs))
    End Sub

    <Fact> Public Sub KB11_InternCode_Basiscodes()
        Dim cs = TestDb.NewDb("MyInternCode")
        Dim b As New InternCode.Basiscodes(U, cs)
        Assert.Equal("", b.Create("ZIVILSTAND"))
        Assert.Equal("8", Q(cs, "SELECT COUNT(*) FROM MyInternCode WHERE GRUPPE='ZIVILSTAND'"))
        Assert.Equal("", b.Create("ZIVILSTAND"))
        Assert.Equal("8", Q(cs, "SELECT COUNT(*) FROM MyInternCode WHERE GRUPPE='ZIVILSTAND'"))
        Assert.Equal("", b.Create("PARZART"))
        Assert.Equal("technische Parzelle", InternCode.Bezeichnung("PARZART", "19", cs))
        Assert.Equal("Für Gruppe 'NIX' keine Definitionen vorhanden.", b.Create("NIX"))
        Assert.Equal("", b.Neuzuteilung("ZIVILSTAND", ""))
        Assert.Equal("In eingetragener Partnerschaft", InternCode.Bezeichnung("ZIVILSTAND", "6", cs))
    End Sub

    ' ---------------------------------------------------------------- KB12–KB13 Kalender
    <Fact> Public Sub KB12_Kalender_Defaults()
        Dim cs = TestDb.NewDb("SollStdDt", "MyInternCode")
        Assert.Equal("", Kalender.SaveDefaults("ALLGEMEIN", "2025", "LU", U, cs))
        Assert.Equal("", Kalender.SaveDefaults("ALLGEMEIN", "2026", "LU", U, cs))
        Assert.Equal("15", Q(cs, "SELECT COUNT(*) FROM SollStdDt WHERE JAHR='2025'"))
        Assert.Equal("15", Q(cs, "SELECT COUNT(*) FROM SollStdDt WHERE JAHR='2026'"))
        Assert.Equal("Karfreitag", Q(cs, "SELECT NOTIZ FROM SollStdDt WHERE DATUM='18.04.2025'"))
        Assert.Equal("DATUM nicht korrekt", Kalender.SaveDefaults("ALLGEMEIN", "2030", "LU", U, cs))
        Assert.Equal(30 + 10, Kalender.GetKalenderTage("", cs).Rows.Count)
        Dim k As New Kalender.Item With {.KalenderID = "FERIEN", .Datum = "06.07.2025", .Notiz = "Sommer"}
        Assert.Equal("DATUMBIS nicht definiert", k.Save(U, cs))
        k.DatumBis = "10.08.2025" : Assert.Equal("", k.Save(U, cs))
        Assert.True(k.IsAdded(cs))
        Dim it As New Kalender.Items : it.Read("ID='FERIEN'", "", cs)
        Assert.Equal("10.08.2025", it.az(0).DatumBis)
        Assert.Equal("", k.Delete("ALLGEMEIN", "", cs))
        Assert.Equal("1", Q(cs, "SELECT COUNT(*) FROM SollStdDt"))
        Assert.Equal("", New InternCode.Item With {.Gruppe = "KALENDER", .ID = "GR", .Option1 = "SITZUNGEN"}.Save(U, cs))
        Assert.Equal("SITZUNGEN", Kalender.Kalendergruppe("GR", "", cs))
    End Sub

    <Fact> Public Sub KB13_Kalender_Arbeitstage()
        Dim dt As New DataTable : dt.Columns.Add("DATUM")
        dt.Rows.Add("09.05.2024") : dt.Rows.Add("20.05.2024") : dt.Rows.Add("25.05.2024")
        Assert.Equal(23, Kalender.Arbeitstage("2024", "05", "", "", Nothing))
        Assert.Equal(21, Kalender.Arbeitstage("2024", "05", "", "", dt))
        Assert.Equal(4, Kalender.Arbeitstage("06.05.2024", "10.05.2024", dt))
        Assert.Equal(0, Kalender.Arbeitstage("10.05.2024", "06.05.2024", dt))
        Dim cs = TestDb.NewDb("SollStdDt", "SollStd", "StammJahr", "MyInternCode")
        Assert.Equal("", Kalender.SaveDefaults("ALLGEMEIN", "2025", "LU", U, cs))
        TestDb.Exec(cs, "INSERT INTO SollStd (ID, JAHR, KALENDER, LC) VALUES ('S1','2025','ALLGEMEIN','N')")
        TestDb.Exec(cs, "INSERT INTO StammJahr (JAHR, ID, TYP, STDPLAN, LC) VALUES ('2025','M1','M','S1','N')")
        Dim soll = Kalender.GetSollstunden("M1", cs)
        Assert.Equal(15, soll.Rows.Count)
        Assert.Equal("01.01.2025", soll.Rows(0)("DATUM").ToString())
        Assert.Equal(0, Kalender.GetSollstunden("M2", cs).Rows.Count)
        Assert.Equal(13, Kalender.FerienUndFeiertage(2030, cs).Count)
        Assert.Equal("", New Kalender.Item With {.KalenderID = "FERIEN", .Datum = "06.07.2025", .DatumBis = "08.07.2025"}.Save(U, cs))
        Assert.Equal("", New Kalender.Item With {.KalenderID = "GESPERRT", .Datum = "01.12.2025", .DatumBis = "02.12.2025"}.Save(U, cs))
        Dim fe = Kalender.FerienUndFeiertage(2025, cs)
        Assert.Equal(18, fe.Count)
        Assert.Contains("07.07.2025", fe.Cast(Of String))
        Assert.True(Kalender.PeriodeGesperrt("30.11.2025", "01.12.2025", cs))
        Assert.False(Kalender.PeriodeGesperrt("03.12.2025", "05.12.2025", cs))
        Assert.Equal("", New InternCode.Item With {.Gruppe = "KALENDER", .ID = "GR", .Bezeichnung = "Gemeinderat", .Option1 = "SITZUNGEN"}.Save(U, cs))
        Dim sk = Kalender.SitzungsKalender(True, cs)
        Assert.Equal({"", "GR"}, sk.Select(Function(p) p.Key).ToArray())
    End Sub

    ' ---------------------------------------------------------------- KB14 Kanton
    <Fact> Public Sub KB14_Kanton()
        Dim cs = TestDb.NewDb("v_kanton", "v_gemeinde")
        Assert.Equal("", New Kanton.Item With {.Kanton_ID = 3, .Kanton_Kürzel = "LU", .Kanton_Name = "Luzern"}.Save(U, cs))
        Assert.Equal("", New Kanton.Item With {.Kanton_ID = 1, .Kanton_Kürzel = "ZH", .Kanton_Name = "Zürich"}.Save(U, cs))
        Assert.Equal("ID nicht definiert.", New Kanton.Item With {.Kanton_Kürzel = "XX"}.Save(U, cs))
        Assert.Equal("", New Kanton.Item With {.Kanton_ID = 3, .Kanton_Kürzel = "LU", .Kanton_Name = "Kanton Luzern"}.Save(U, cs))
        Assert.Equal("Kanton Luzern", Q(cs, "SELECT NAME FROM v_kanton WHERE ID=3"))
        Assert.Equal("LU", Kanton.Kürzel(3, cs))
        Assert.Equal("", Kanton.Kürzel(4, cs))
        Assert.Equal("LU", Kanton.GetKürzel(3))
        Assert.Equal("-1", Kanton.GetKürzel(27))
        Assert.Equal(2, Kanton.LoadCodes(cs).Rows.Count)
        Assert.Equal(2, Kanton.LoadCodesToMyItems(cs).Count)
        TestDb.Exec(cs, "INSERT INTO v_gemeinde (ID, BEZ, KANTON_ID, LC) VALUES (1061,'Luzern',3,'N')")
        Assert.Contains("Referenzen vorhanden", Kanton.Delete(3, cs)(0))
        Assert.Equal({"", ""}, Kanton.Delete(1, cs))
        Assert.Equal(6, Kantone.GetKantone().Count)
    End Sub

    ' ---------------------------------------------------------------- KB15 Kontakte
    <Fact> Public Sub KB15_Kontakte()
        Dim cs = TestDb.NewDb("AdrKontakt", "Adresse")
        TestDb.Exec(cs, "INSERT INTO Adresse (ID, BEZ1, POSTADR, LC) VALUES ('A1','Muster AG','-','N')")
        Dim post As New Kontakte.Item With {.AdressID = "A1", .KontaktID = Kontakte.ID2_Postadresse, .GruppeID = Kontakte.Gruppe.Postadresse,
                                            .Name = "Muster", .Vorname = "Hans", .Anrede = "Herr", .PLZ = "6000", .Ort = "Luzern"}
        Assert.Equal("", post.Save(U, cs))
        Dim zus As New Kontakte.Item With {.AdressID = "A1", .KontaktID = "Filiale", .GruppeID = "Z", .Name = "Filiale Zug", .Strasse = "Baarerstr. 1", .PLZ = "6300", .Ort = "Zug"}
        Assert.Equal("", zus.Save(U, cs))
        Assert.Equal("Kontakt: GRUPPE nicht definiert", New Kontakte.Item With {.AdressID = "A1", .KontaktID = "x"}.Save(U, cs))
        Assert.Equal("Herr" & Environment.NewLine & "Hans Muster" & Environment.NewLine & "6000 Luzern", Q(cs, "SELECT POSTADR FROM Adresse WHERE ID='A1'"))
        Assert.True(Kontakte.HasPostAdresse("A1", cs))
        Assert.Equal(2, Kontakte.GetAdressen("A1", cs).Rows.Count)
        Assert.Equal(1, Kontakte.GetAdresse("A1", "Filiale", cs).Rows.Count)
        Dim pa = Kontakte.PostAdresse("A1", "", True, New Mandant.CurrentParameter(), cs)
        Assert.Equal("Herr" & Chr(11) & "Hans Muster" & Chr(11) & "6000 Luzern", pa(0))
        Assert.Contains("Muster", pa(1))
        Assert.Equal({"", ""}, Kontakte.PostAdresse("", "", True, Nothing, cs))
        Assert.Equal("6000 Luzern", Kontakte.Zusatzadresse("A1", cs))
        Assert.Equal("", Kontakte.Delete("A1", Kontakte.Gruppe.Postadresse, Kontakte.ID2_Postadresse, cs))
        Assert.False(Kontakte.HasPostAdresse("A1", cs))
        Assert.Equal("-", Q(cs, "SELECT POSTADR FROM Adresse WHERE ID='A1'"))
    End Sub

    ' ---------------------------------------------------------------- KB16 KontoKore
    <Fact> Public Sub KB16_KontoKore()
        Dim cs = TestDb.NewDb("Stamm", "Buchung", "Stunden", "Inventar", "Settings", "MyInternCode", "Bereich", "Pendenz", "Meldung")
        Assert.Equal("", New KontoKore.Item(True) With {.ID = "100", .Bezeichnung = "Verwaltung"}.Save(U, cs))
        Assert.Equal("", New KontoKore.Item(False) With {.ID = "200", .Bezeichnung = "Friedhof"}.Save(U, cs))
        Assert.Equal("S|T", Q(cs, "SELECT MIN(TYP) + '|' + MAX(TYP) FROM Stamm"))
        Assert.Equal(1, KontoKore.GetItems(True, True, cs).Count)
        Assert.Equal("Friedhof", KontoKore.Bezeichnung("200", False, cs))
        TestDb.Exec(cs, "INSERT INTO Buchung (ID, KOST, LC) VALUES ('B1','100','N')")
        TestDb.Exec(cs, "INSERT INTO Stunden (ID, KOST, LC) VALUES ('S1','100','N')")
        TestDb.Exec(cs, "INSERT INTO Inventar (ID, KOST, LC) VALUES ('I1','100','N')")
        TestDb.Exec(cs, "INSERT INTO Stamm (TYP, ID, GRUPPE3, LC) VALUES ('M','M1','100','N')")
        TestDb.Exec(cs, "INSERT INTO Settings (ANWENDER, REGISTER, EINTRAG, WERT, LC) VALUES ('u','Favoriten','StammS','100','N')")
        Assert.Contains("besteht bereits", KontoKore.Rename("100", "100", True, cs)(0))
        Assert.Equal({"", ""}, KontoKore.Rename("100", "110", True, cs))
        Assert.Equal("110|110|110|110|110", Q(cs, "SELECT (SELECT KOST FROM Buchung) + '|' + (SELECT KOST FROM Stunden) + '|' + (SELECT KOST FROM Inventar) + '|' + (SELECT GRUPPE3 FROM Stamm WHERE TYP='M') + '|' + (SELECT WERT FROM Settings)"))
        Assert.True(KontoKore.IsExisting("110", True, cs))
        Assert.Contains("Referenzen vorhanden", KontoKore.Delete("110", True, cs)(0))
        Assert.Equal({"", ""}, KontoKore.Delete("200", False, cs))
        Dim dtK As New DataTable : dtK.Columns.Add("ID") : dtK.Columns.Add("KONTO") : dtK.Columns.Add("TYP")
        dtK.Rows.Add("200", "", "T") : dtK.Rows.Add("110", "3000", "S")
        Assert.True(KontoKore.IstKostenträger("200", dtK))
        Assert.False(KontoKore.IstKostenträger("3000", dtK))
        Dim it As New KontoKore.Items(True) : it.Read("", "", cs)
        Assert.Equal("110", it.ba(0).ID)
    End Sub

    ' ---------------------------------------------------------------- KB17–KB18 Land
    <Fact> Public Sub KB17_Land()
        Dim cs = TestDb.NewDb("v_land", "Adresse", "AdrKontakt", "v_plz")
        TestDb.Exec(cs, "INSERT INTO v_land (ID, LC) VALUES (1,'N')")
        TestDb.Exec(cs, "INSERT INTO v_land (ID, LC) VALUES (2,'N')")
        Assert.Equal("", New Land.Item With {.Land_ID = 1, .Land_Name = "Schweiz", .Land_AlphaCode = "che"}.Save(U, cs))
        Assert.Equal("", New Land.Item With {.Land_ID = 2, .Land_Name = "Deutschland", .Land_AlphaCode = "deu", .Land_UmsystemCode = "DE"}.Save(U, cs))
        Assert.Equal("ID nicht definiert.", New Land.Item With {.Land_Name = "X"}.Save(U, cs))
        Assert.Equal(1, Land.GetLandIdByAlphaCode("CHE", cs))
        Assert.Equal(-1, Land.GetLandIdByAlphaCode("AUT", cs))
        Assert.False(Land.AlphaCodeIsUnique("CHE", cs))
        Assert.True(Land.AlphaCodeIsUnique("AUT", cs))
        Assert.False(Land.LandIdIsUnique("2", cs))
        Assert.Equal("Deutschland", Land.BezeichnungByAlphaCode1("DEU", cs))
        Assert.Equal(2, Land.ToQueryTableUmsysteme(cs).Rows.Count)
        Assert.True(Land.IsKantonskürzel("lu"))
        TestDb.Exec(cs, "INSERT INTO Adresse (ID, LAND, NATION, LC) VALUES ('A1','DEU','DEU','N')")
        TestDb.Exec(cs, "INSERT INTO v_plz (ID, LAND, LC) VALUES ('10115','DEU','N')")
        Assert.Contains("schon vorhanden", Land.RenameAlphaCode("CHE", "DEU", cs)(0))
        Assert.Equal({"", ""}, Land.RenameAlphaCode("GER", "DEU", cs))
        Assert.Equal("GER|GER|GER", Q(cs, "SELECT (SELECT LAND FROM Adresse) + '|' + (SELECT NATION FROM Adresse) + '|' + (SELECT LAND FROM v_plz)"))
        Assert.Contains("Referenzen vorhanden", Land.Delete(2, cs)(0))
        Assert.Equal({"", ""}, Land.Delete(1, cs))
        Assert.Contains("nicht gefunden", Land.Delete(1, cs)(0))
    End Sub

    <Fact> Public Sub KB18_Land_Upgrade()
        Dim cs = TestDb.NewDb("Adresse", "AdrKontakt", "v_plz", "MyInternCode", "v_land")
        ' the V8 layout: text ID, no CODE
        Assert.Equal("", gecko.Lib.Data.Db.DbFieldChange("v_land", "ID", gecko.Lib.Data.Db.DbType.dbText, cs))
        Assert.True(gecko.Lib.Data.Db.DbFieldDelete("v_land", "CODE", cs))
        TestDb.Exec(cs, "INSERT INTO v_land (ID, BEZ, LC) VALUES ('CH','Schweiz','N')")
        TestDb.Exec(cs, "INSERT INTO Adresse (ID, LAND, NATION, LC) VALUES ('A1','CH','DE','N')")
        TestDb.Exec(cs, "INSERT INTO AdrKontakt (ID, ID2, LAND, LC) VALUES ('A1','K','AT','N')")
        TestDb.Exec(cs, "INSERT INTO v_plz (ID, LAND, LC) VALUES ('6000','CH','N')")
        Assert.True(Land.Import.TabelleLandIsExisting(cs))
        Assert.False(Land.Import.TabelleLandIstMigriert(cs))
        Assert.Equal("", Land.Upgrade.ChangeIsoColumnToAlphaCode1(cs))
        Assert.Equal("CH", Q(cs, "SELECT CODE FROM v_land"))
        Assert.True(Land.Import.TabelleLandIstMigriert(cs))
        Assert.Equal("CHE|DEU|AUT|CHE", Q(cs, "SELECT (SELECT LAND FROM Adresse) + '|' + (SELECT NATION FROM Adresse) + '|' + (SELECT LAND FROM AdrKontakt) + '|' + (SELECT LAND FROM v_plz)"))
        ' the import finds the migrated row by its old code and keeps it; a new country is added by ID
        Dim cur = Land.Import.ToQueryTable(cs)
        Assert.Equal("", Land.Import.Update1(New Land.Item With {.Land_ID = 1, .Land_Name = "Schweiz", .Land_AlphaCode = "che", .Land_IsoCode = "CH"}, cur, U, cs))
        Assert.Equal("", Land.Import.Update1(New Land.Item With {.Land_ID = 2, .Land_Name = "Österreich", .Land_AlphaCode = "aut", .Land_IsoCode = "AT"}, cur, U, cs))
        Assert.Equal("CHE|AUT", Q(cs, "SELECT (SELECT ALPHA_CODE FROM v_land WHERE CODE='CH') + '|' + (SELECT ALPHA_CODE FROM v_land WHERE ID=2)"))
        Assert.Equal("", InternCode.Add("LANDCD", "CH", U, cs))
        Assert.Equal("", Land.Upgrade.MoveCodeFromTableInternCodeToLand(cs))
        Assert.False(InternCode.IsExisting("LANDCD", "CH", cs))
        Assert.Equal("CHE", Land.Upgrade.GetAlphaCode("CH"))
        Assert.Equal("", Land.Upgrade.GetAlphaCode("QQ"))
    End Sub

    ' ---------------------------------------------------------------- KB19 Leistungsart
    <Fact> Public Sub KB19_Leistungsart()
        Dim cs = TestDb.NewDb("Stamm", "Stunden", "Buchung", "ZeitKarte", "MyInternCode", "Bereich", "Settings")
        Assert.Equal("", New Leistungsart.Item("ADM") With {.ID = "L1", .Bezeichnung = "Sitzung", .IstZeitart = True}.Save(U, cs))
        Assert.Equal("BEREICH nicht definiert", New Leistungsart.Item("") With {.ID = "L9"}.Save(U, cs))
        Assert.Equal({"", ""}, Leistungsart.Copy("L1", "L2", "ADM", U, cs))
        Assert.Contains("bereits vorhanden", Leistungsart.Copy("L1", "L2", "ADM", U, cs)(0))
        Assert.Equal("K|P|N|2|-|-|Sitzung", Q(cs, "SELECT TYP + '|' + VCODE + '|' + KORE + '|' + STATUS + '|' + GULTIGVON + '|' + GULTIGBIS + '|' + BEZ FROM Stamm WHERE ID='L2'"))
        Assert.True(Leistungsart.IsAnwesenheitskonto("L2", "ADM", cs))
        Assert.False(Leistungsart.IsAbwesenheitskonto("L2", "ADM", cs))
        Assert.Equal("", New Leistungsart.Item("ADM") With {.ID = "FE", .Bezeichnung = "Ferien", .VerrechnungsCode = "f"}.Save(U, cs))
        Assert.True(Leistungsart.IsAbwesenheitskonto("FE", "ADM", cs))
        Assert.Equal("('FE')", Leistungsart.KontoAbsenzen("ADM", cs))
        Assert.Equal("Sitzung", Leistungsart.Bezeichnung("L2", "ADM", cs))
        TestDb.Exec(cs, "INSERT INTO Stunden (ID, KONTO, BEREICH, LC) VALUES ('S1','L1','ADM','N')")
        Assert.Contains("Referenzen vorhanden", Leistungsart.Delete("ADM", "L1", cs)(0))
        Assert.Equal({"", ""}, Leistungsart.Rename("ADM", "L1", "L3", True, cs))
        Assert.Equal("L3", Q(cs, "SELECT KONTO FROM Stunden"))
        Assert.Equal({"", ""}, Leistungsart.Delete("ADM", "L2", cs))
        Dim it As New Leistungsart.Items("ADM") : it.Read("", "", cs)
        Assert.Equal({"FE", "L3"}, it.bc.Cast(Of Leistungsart.Item).Select(Function(x) x.ID).OrderBy(Function(s) s).ToArray())
    End Sub
End Class
