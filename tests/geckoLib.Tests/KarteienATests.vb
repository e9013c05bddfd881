' Karteien part A: addresses, relations, neighbours, areas, Stamm cards,
' business areas, buildings, entrances, assignments and municipality codes, run through the
' library's own classes against the SQL Server stand-in.
Imports K = gecko.Lib.Karteien

Public Class KarteienATests

    Private Const U As String = "u"

    Private Shared Function NewAdresse(id As String, nachname As String, rufname As String, anrede As String) As K.Adresse.Item
        Dim a As New K.Adresse.Item()
        a.ID = id : a.TYP = "S" : a.Nachname = nachname : a.Rufname = rufname : a.Anrede = anrede
        a.Strasse = "Dorfstrasse 1" : a.PLZ = "8000" : a.Ort = "Zürich"
        Return a
    End Function

    ' ---------------------------------------------------------------- Adressen

    <Fact> Public Sub AddressCard_SaveReadCopyDelete()
        Dim cs = TestDb.NewDb("Adresse", "v_land", "AdrKontakt", "AdrGruppe", "AdresseDok")
        ' Save returns an empty string on success and a German message on failure, as the refused
        ' card two lines down shows.
        Assert.Equal("", NewAdresse("TEST1", "Muster", "Hans", "Herr").Save(U, cs))
        Assert.Equal("", NewAdresse("TEST2", "Beispiel", "Anna", "Frau").Save(U, cs))
        ' An ID of "-" counts as undefined, so this card is refused and only TEST1 and TEST2 reach
        ' the table, which the list count of 2 below relies on.
        Assert.Equal("ID nicht definiert", NewAdresse("-", "X", "Y", "").Save(U, cs))
        ' The stored BEZ puts Nachname before Rufname ("Muster Hans"), while FullName on the item
        ' read back puts Rufname first ("Hans Muster").
        Assert.Equal("Muster Hans", TestDb.One(cs, "SELECT BEZ FROM Adresse WHERE ID='TEST1'"))
        Assert.Equal("Hans Muster", K.Adresse.GetItem("TEST1", cs).FullName)
        Dim items As New K.Adresse.Items()
        ' An empty filter with sort Adresse.ID reads every stored card.
        items.Read("", "Adresse.ID", cs)
        Assert.Equal(2, items.List.Count)
        ' Copy, Delete and Rename return a two-element string array: {"", ""} means success, and
        ' when a call fails, element 0 carries the message, as the Rename checks further down read
        ' it.
        Assert.Equal({"", ""}, K.Adresse.Copy("TEST1", U, cs))
        ' The copy is located through a BEZ ending in "(KOPIE)"; its BEZ1 holds the source card's
        ' full name in parentheses.
        Assert.Equal("(Hans Muster)", TestDb.One(cs, "SELECT BEZ1 FROM Adresse WHERE BEZ LIKE '%(KOPIE)'"))
        Assert.Equal({"", ""}, K.Adresse.Delete("TEST2", cs))
        ' After Delete, GetItem yields Nothing rather than an empty item, so callers must test for
        ' Nothing.
        Assert.Null(K.Adresse.GetItem("TEST2", cs))
    End Sub

    <Fact> Public Sub Save_DerivesGeschlechtAndStopsMailForDeceased()
        Dim cs = TestDb.NewDb("Adresse", "v_land")
        Dim a = NewAdresse("P1", "Muster", "Hans", "Herr")
        ' The date is given without leading zeros and the mail flag is set, so reading back shows
        ' both the date normalisation and the rule for deceased persons.
        a.Todesdatum = "1.2.2020" : a.Versand = True
        Assert.Equal("", a.Save(U, cs))
        Dim b = K.Adresse.GetItem("P1", cs)
        ' Save derives Geschlecht from the Anrede: "Herr" becomes "1".
        Assert.Equal("1", b.Geschlecht)
        ' "1.2.2020" is stored and read back zero-padded as "01.02.2020".
        Assert.Equal("01.02.2020", b.Todesdatum)
        ' Versand was True when saved, but is cleared because a Todesdatum is set.
        Assert.False(b.Versand)
        Dim c As New K.Adresse.Item() With {.ID = "P2"}
        ' A card with an ID but no TYP is refused; the ID check alone is not enough for Save.
        Assert.Equal("TYP nicht definiert", c.Save(U, cs))
    End Sub

    <Fact> Public Sub RenameMovesReferences_VerbindenLinksPartners()
        Dim cs = TestDb.NewDb("Adresse", "v_land", "Stamm", "Besitzer", "AdrGruppe", "ParzRechte")
        NewAdresse("ALT", "Muster", "Hans", "Herr").Save(U, cs)
        NewAdresse("B", "Muster", "Eva", "Frau").Save(U, cs)
        ' A single ParzRechte row that points at B is enough for HasReferenzItems to report that
        ' table's name.
        TestDb.Exec(cs, "INSERT INTO ParzRechte (ID, PARZELLE_ID, ADRESSE_ID, LC) VALUES ('R1','P1','B','N')")
        Assert.Equal("ParzRechte", K.Adresse.HasReferenzItems("B", cs))
        TestDb.Exec(cs, "INSERT INTO Stamm (TYP, ID, BEREICH, GRUPPE1, LC) VALUES ('Z','Z1','B1','ALT','N')")
        TestDb.Exec(cs, "INSERT INTO Besitzer (ID, ID2, LC) VALUES ('P1','ALT','N')")
        ' ALT is referenced from Stamm.GRUPPE1 and Besitzer.ID2, yet only "Stamm" is returned, so
        ' the result names one referencing table, not all of them.
        Assert.Equal("Stamm", K.Adresse.HasReferenzItems("ALT", cs))
        ' Adresse.Rename takes the new ID first and the old ID second; with both merge flags
        ' False, a target ID that already exists (B) is refused.
        Assert.Equal("Adresse 'B' besteht bereits.", K.Adresse.Rename("B", "ALT", False, False, U, cs)(0))
        ' Renaming to the unused ID NEU rewrites the references in Stamm.GRUPPE1 and Besitzer.ID2,
        ' which the next checks read, and removes the ALT card.
        Assert.Equal({"", ""}, K.Adresse.Rename("NEU", "ALT", False, False, U, cs))
        Assert.Equal("NEU", TestDb.One(cs, "SELECT GRUPPE1 FROM Stamm WHERE ID='Z1'"))
        Assert.Equal("NEU", TestDb.One(cs, "SELECT ID2 FROM Besitzer WHERE ID='P1'"))
        Assert.False(K.Adresse.IsExisting("ALT", False, cs))
        ' Verbinden links two cards both ways: afterwards each card's REFID holds the other's ID.
        Assert.Equal("", K.Adresse.Verbinden("NEU", "B", cs))
        Assert.Equal("B", TestDb.One(cs, "SELECT REFID FROM Adresse WHERE ID='NEU'"))
        Assert.Equal("NEU", TestDb.One(cs, "SELECT REFID FROM Adresse WHERE ID='B'"))
        ' VerbundIdLösen undoes the link; B's REFID is set to "-" rather than emptied.
        Assert.Equal("", K.Adresse.VerbundIdLösen("NEU", "B", cs))
        Assert.Equal("-", TestDb.One(cs, "SELECT REFID FROM Adresse WHERE ID='B'"))
    End Sub

    <Fact> Public Sub Rename_MergeDeletesUnreferencedOldCard()
        Dim cs = TestDb.NewDb("Adresse", "v_land", "Besitzer")
        NewAdresse("A", "Muster", "Hans", "Herr").Save(U, cs)
        NewAdresse("A2", "Muster", "Hans", "Herr").Save(U, cs)
        NewAdresse("C", "Beispiel", "Anna", "Frau").Save(U, cs)
        ' D is written straight to the table with BEZ1 "Eva Beispiel" and no TYP, next to C, which
        ' was saved normally as Anna Beispiel.
        TestDb.Exec(cs, "INSERT INTO Adresse (ID, BEZ1, NACHNAME, ADRNREXT, LC) VALUES ('D','Eva Beispiel','Beispiel','','N')")
        TestDb.Exec(cs, "INSERT INTO Besitzer (ID, ID2, LC) VALUES ('P1','A2','N')")
        ' The duplicate check for A with an empty SubjektID returns "" and leaves D in place.
        Assert.Equal("", K.Adresse.CheckAndDeleteDoppelteAdresseWindowsClient(New K.Adresse.KontaktData With {.AdressID = "A", .SubjektID = ""}, U, cs))
        Assert.True(K.Adresse.IsExisting("D", False, cs))
        ' With SubjektID "-" the check again returns "" and C, a different person from A,
        ' survives.
        Assert.Equal("", K.Adresse.CheckAndDeleteDoppelteAdresseWindowsClient(New K.Adresse.KontaktData With {.AdressID = "A", .SubjektID = "-"}, U, cs))
        Assert.True(K.Adresse.IsExisting("C", False, cs))
        ' Unlike the refused rename above, both merge flags set let A2 be renamed onto the
        ' existing A: the Besitzer row moves to A and the A2 card no longer exists, since nothing
        ' else refers to it.
        Assert.Equal({"", ""}, K.Adresse.Rename("A", "A2", True, True, U, cs))
        Assert.Equal("A", TestDb.One(cs, "SELECT ID2 FROM Besitzer WHERE ID='P1'"))
        Assert.False(K.Adresse.IsExisting("A2", False, cs))
    End Sub

    <Fact> Public Sub AddressAndSalutationTexts()
        Dim cs = TestDb.NewDb("Adresse", "v_land", "PenAdr")
        NewAdresse("TEST1", "Muster", "Hans", "Herr").Save(U, cs)
        NewAdresse("TEST2", "Muster-Keller", "Eva", "Frau").Save(U, cs)
        ' GetAdresse separates the lines of a postal address with Environment.NewLine, so the
        ' expected texts are built with it.
        Dim nl = Environment.NewLine
        ' Postal format: the Anrede followed by a trailing space, then "Rufname Nachname", the
        ' street, and "PLZ Ort", one per line.
        Assert.Equal("Herr " & nl & "Hans Muster" & nl & "Dorfstrasse 1" & nl & "8000 Zürich",
                     K.Adresse.GetAdresse("TEST1", K.Adresse.FormatAdresse.Postadresse, cs))
        Assert.StartsWith("Frau " & nl & "Eva Muster-Keller", K.Adresse.GetAdresse("TEST2", K.Adresse.FormatAdresse.Postadresse, cs))
        ' An unknown ID gives a fixed placeholder text, not Nothing or an empty string.
        Assert.Equal("ADRESSE NICHT HINTERLEGT.", K.Adresse.GetAdresse("NONE", K.Adresse.FormatAdresse.Allgemein, cs))
        ' Only the part of a double name before the hyphen is used, the title is placed between
        ' Anrede and name, and a Nothing parameter object is accepted.
        Assert.Equal("Sehr geehrte Frau Dr. Muster", K.Adresse.SetAnredezeile("Frau", "Muster-Keller", "Dr.", Nothing))
        Dim p As New K.Mandant.CurrentParameter()
        ' "Herr" produces the masculine "Sehr geehrter", against "Sehr geehrte" for "Frau" above.
        Assert.Equal("Sehr geehrter Herr Muster", New K.Adresse.Anschrift("TEST1", "", False, p, cs).CurrentAnrede)
        ' The PenAdr row ties TEST1 to case F1, ZNR 0, type G; GetDossierAdresse then renders that
        ' address on one comma-separated line.
        TestDb.Exec(cs, "INSERT INTO PenAdr (FALLID, ZNR, ID, TYP, DEFADR, LC) VALUES ('F1','0','TEST1','G','1','N')")
        Assert.Equal("Hans Muster, Dorfstrasse 1, 8000 Zürich", K.Adresse.GetDossierAdresse("BAKO", "G", "F1", "0", False, False, False, False, p, cs))
        ' SchreibweiseAnreden is reset in Finally, so a failing assertion cannot leave this
        ' parameter object at 2.
        Try
            p.SchreibweiseAnreden = 2
            ' With SchreibweiseAnreden 2, a "Firma" salutation becomes the neutral "Guten Tag",
            ' and the name "AG" does not appear.
            Assert.Equal("Guten Tag", K.Adresse.SetAnredezeile("Firma", "AG", "", p))
        Finally
            p.SchreibweiseAnreden = 0
        End Try
    End Sub

    <Fact> Public Sub FindAndLookUp()
        Dim cs = TestDb.NewDb("Adresse", "v_land", "PenAdr")
        NewAdresse("M1", "Muster", "Hans", "Herr").Save(U, cs)
        NewAdresse("M2", "Mustermann", "Max", "Herr").Save(U, cs)
        NewAdresse("X1", "Beispiel", "Eva", "Frau").Save(U, cs)
        ' The search text "Mus" matches M1 and M2 through their BEZ and skips X1; the rows come
        ' back in BEZ order.
        Dim t = K.Adresse.ToTable("Mus", False, "", False, cs)
        Assert.Equal({"Muster Hans", "Mustermann Max"}, t.Rows.Cast(Of DataRow).Select(Function(r) r("BEZ").ToString()).ToArray())
        ' IdByFullName expects the "Rufname Nachname" order of FullName, not the BEZ order.
        Assert.Equal("M2", K.Adresse.IdByFullName("Max Mustermann", cs))
        Assert.Equal("M1", K.Adresse.FindPerson("Hans", "Muster", "", "", "", "", cs))
        ' No matching person gives "", not Nothing.
        Assert.Equal("", K.Adresse.FindPerson("Hans", "Nobody", "", "", "", "", cs))
        ' Find searches within case F1, ZNR 0, so M2 has to be linked through PenAdr first.
        TestDb.Exec(cs, "INSERT INTO PenAdr (FALLID, ZNR, ID, TYP, LC) VALUES ('F1','0','M2','G','N')")
        Assert.Equal("M2", K.Adresse.Find("F1", "0", "Max", "Mustermann", "", cs))
        Assert.True(K.Adresse.IsExisting("M1", False, cs))
        Assert.False(K.Adresse.IsExisting("NONE", False, cs))
    End Sub

    ' ---------------------------------------------------------------- AdressGruppen

    <Fact> Public Sub Relations_AddReadDelete()
        Dim cs = TestDb.NewDb("Adresse", "v_land", "AdrGruppe", "MyInternCode")
        NewAdresse("P1", "Muster", "Hans", "Herr").Save(U, cs)
        NewAdresse("P2", "Muster", "Eva", "Frau").Save(U, cs)
        NewAdresse("K1", "Muster", "Tim", "Herr").Save(U, cs)
        ' After P1 is recorded with "Ehemann" towards P2, the row with ID P2 and ADRESSE_ID P1
        ' holds the reverse term "Ehefrau", which is what the next query reads.
        Assert.Equal("", K.AdressGruppen.AddRelation("P1", "P2", "Ehemann", U, cs))
        Assert.Equal("Ehefrau", TestDb.One(cs, "SELECT GRUPPE FROM AdrGruppe WHERE ID='P2' AND ADRESSE_ID='P1'"))
        ' K1, a "Herr", recorded with "Mutter" towards P2, appears in P2's list as "Sohn".
        Assert.Equal("", K.AdressGruppen.AddRelation("K1", "P2", "Mutter", U, cs))
        Dim items As New K.AdressGruppen.Items("P2")
        ' Reading P2's relations sorted by GRUPPE gives Ehefrau before Sohn, so list index 1 is
        ' the K1 row, whose related name is Tim Muster.
        items.Read("", "AdrGruppe.GRUPPE", cs)
        Assert.Equal({"Ehefrau", "Sohn"}, items.List.Cast(Of K.AdressGruppen.Item).Select(Function(x) x.Gruppe).ToArray())
        Assert.Equal("Tim Muster", items.List(1).AdresseRelatedName)
        Assert.Equal("Ehefrau", K.AdressGruppen.GetVerwandtschaftsgrad("P1", "P2", cs))
        ' Adding another relation for the same pair still returns "".
        Assert.Equal("", K.AdressGruppen.AddRelation("P1", "P2", "Nachbar", U, cs))
        ' An item without an ID is refused before anything is written.
        Assert.Equal("ID nicht definiert", New K.AdressGruppen.Item().Save(U, cs))
        ' Delete removes only the P1/P2 pair; K1's relation to P2 keeps its value, as the last
        ' check shows.
        Assert.Equal("", K.AdressGruppen.Delete("P1", "P2", cs))
        Assert.Equal("", K.AdressGruppen.GetVerwandtschaftsgrad("P1", "P2", cs))
        Assert.Equal("Sohn", K.AdressGruppen.GetVerwandtschaftsgrad("K1", "P2", cs))
    End Sub

    <Fact> Public Sub AddRelation_ReverseGroupFollowsGeschlecht()
        Dim cs = TestDb.NewDb("Adresse", "v_land", "AdrGruppe")
        NewAdresse("T", "Muster", "Eva", "Frau").Save(U, cs)
        NewAdresse("S", "Muster", "Tim", "Herr").Save(U, cs)
        NewAdresse("M", "Muster", "Anna", "Frau").Save(U, cs)
        NewAdresse("B", "Muster", "Max", "Herr").Save(U, cs)
        ' T and S are both recorded with "Mutter" towards M, and come back as "Tochter" and
        ' "Sohn"; the two cards differ only by Anrede (Frau against Herr).
        K.AdressGruppen.AddRelation("T", "M", "Mutter", U, cs)
        K.AdressGruppen.AddRelation("S", "M", "Mutter", U, cs)
        ' The reverse direction works too: M recorded with "Tochter" towards T is read back as
        ' "Mutter".
        K.AdressGruppen.AddRelation("M", "T", "Tochter", U, cs)
        K.AdressGruppen.AddRelation("T", "B", "Schwester", U, cs)
        Assert.Equal("Tochter", K.AdressGruppen.GetVerwandtschaftsgrad("T", "M", cs))
        Assert.Equal("Sohn", K.AdressGruppen.GetVerwandtschaftsgrad("S", "M", cs))
        Assert.Equal("Mutter", K.AdressGruppen.GetVerwandtschaftsgrad("M", "T", cs))
        ' B is a "Herr", yet T's term towards B is "Schwester", in line with T's own Anrede.
        Assert.Equal("Schwester", K.AdressGruppen.GetVerwandtschaftsgrad("T", "B", cs))
    End Sub

    ' ---------------------------------------------------------------- AnstösserParzellen

    <Fact> Public Sub NeighbourParcels()
        Dim cs = TestDb.NewDb("Anstoss", "Parzelle")
        For Each p In {"1", "2", "3"}
            ' Parcels 1 to 3 lie on the same street and differ only in their house numbers.
            TestDb.Exec(cs, "INSERT INTO Parzelle (ID, BEZ, HAUSNR, LC) VALUES ('" & p & "','Dorfstrasse','" & p & "','N')")
        Next
        For Each n In {"2", "3"}
            ' Both neighbours, 2 and 3, are stored under plan "Basisplan" of parcel 1.
            Dim it As New K.AnstösserParzellen.Item With {.ParzelleID = "1", .AnstösserPlanID = "Basisplan", .AngrenzendeParzelleID = n}
            Assert.Equal("", it.Save(U, cs))
        Next
        ' Without AngrenzendeParzelleID the item is refused, with a message prefixed "Anstoss:".
        Assert.Equal("Anstoss: ID2 nicht definiert", New K.AnstösserParzellen.Item With {.ParzelleID = "1", .AnstösserPlanID = "Basisplan"}.Save(U, cs))
        Assert.Equal(2, K.AnstösserParzellen.GetItems("1", "Basisplan", cs).Rows.Count)
        ' Copy duplicates parcel 1's neighbour rows from Basisplan into Plan2, so Plan2 also lists
        ' two neighbours.
        Assert.Equal({"", ""}, K.AnstösserParzellen.AnstösserPläne.Copy("1", "Basisplan", "Plan2", U, cs))
        Assert.Equal(2, K.AnstösserParzellen.GetAngrenzendeParzellen("1", "Plan2", cs).Count)
        ' Delete takes the parcel, the plan and the neighbour and removes only that row, so parcel
        ' 2 remains in Basisplan.
        Assert.Equal({"", ""}, K.AnstösserParzellen.Delete("1", "Basisplan", "3", cs))
        Assert.False(K.AnstösserParzellen.IsExisting("1", "Basisplan", "3", cs))
        Assert.Equal(1, K.AnstösserParzellen.GetItems("1", "Basisplan", cs).Rows.Count)
    End Sub

    <Fact> Public Sub GetAnstösser_OwnersOfNeighbours()
        Dim cs = TestDb.NewDb("Anstoss", "Parzelle", "Besitzer", "Adresse", "ParzRechte")
        ' Parcel 1 borders parcel 2 in Basisplan; parcel 2 is owned by A1 with a share of 1/1 and
        ' GULTIGBIS "-".
        TestDb.Exec(cs, "INSERT INTO Anstoss (ID, ANSTOSSPLAN, ID2, LC) VALUES ('1','Basisplan','2','N')")
        TestDb.Exec(cs, "INSERT INTO Besitzer (ID, ID2, GULTIGBIS, ANTEILNENNER, ANTEILZAEHLER, LC) VALUES ('2','A1','-','1','1','N')")
        TestDb.Exec(cs, "INSERT INTO Adresse (ID, BEZ, BEZ1, NACHNAME, STRASSE, PLZ, ORT, VERSAND, LC) VALUES ('A1','Muster Hans','Hans Muster','Muster','Weg 1','8000','Zürich','1','N')")
        ' The parcel selection is passed as a parenthesised text with quoted IDs, not as a plain
        ' ID.
        Dim t = K.AnstösserParzellen.GetAnstösser("('1')", "Basisplan", cs)
        Assert.Equal(1, t.Rows.Count)
        ' The owner name comes from BEZ1 ("Hans Muster"), not from BEZ ("Muster Hans").
        Assert.Equal("Hans Muster", t.Rows(0)("BesitzerName"))
        Assert.Equal("2", t.Rows(0)("GrundstueckRechte"))
    End Sub

    ' ---------------------------------------------------------------- Areas

    <Fact> Public Sub PortalAreas()
        Dim cs = TestDb.NewDb("Portal_Areas")
        ' A2 is saved before A1, so the ordered list below shows that GetAreas sorts by ID and not
        ' by insertion order.
        Assert.Equal("", New K.Areas.Item With {.ID = "A2", .Bezeichnung = "Zwei"}.Save(U, cs))
        Assert.Equal("", New K.Areas.Item With {.ID = "A1", .Bezeichnung = "Eins", .DefaultArea = True}.Save(U, cs))
        Assert.Equal("ID nicht definiert", New K.Areas.Item().Save(U, cs))
        Dim l = K.Areas.GetAreas(cs, True)
        Assert.Equal({"A1", "A2"}, l.Cast(Of gecko.Lib.Runtime.myItems).Select(Function(x) x.strID).ToArray())
        Assert.True(K.Areas.IsExisting("A2", cs))
        ' Delete is a soft delete: the row stays in the table with LC 'J'.
        Assert.Equal({"", ""}, K.Areas.Delete("A2", cs))
        Assert.Equal("J", TestDb.One(cs, "SELECT LC FROM Portal_Areas WHERE ID='A2'"))
        ' Soft-deleted rows are left out, so only A1 is counted.
        Assert.Equal(1, K.Areas.GetAreas(cs).Count)
        Dim items As New K.Areas.Items()
        ' Read takes a raw WHERE condition and a sort text; DefaultArea survives the round trip.
        items.Read("ID='A1'", "", cs)
        Assert.True(items.List(0).DefaultArea)
    End Sub

    ' ---------------------------------------------------------------- Auflage

    <Fact> Public Sub Conditions()
        Dim cs = TestDb.NewDb("Stamm", "PenAufl")
        Assert.Equal("", New K.Auflage.Item With {.ID = "A1", .Bezeichnung = "Lärm"}.Save(U, cs))
        Assert.Equal("", New K.Auflage.Item With {.ID = "A2", .Bezeichnung = "Staub"}.Save(U, cs))
        ' "--" is refused with the same message as a missing ID.
        Assert.Equal("ID nicht definiert", New K.Auflage.Item With {.ID = "--"}.Save(U, cs))
        ' Auflage.Rename takes the old ID first, the opposite order to Adresse.Rename, and refuses
        ' a target ID that already exists.
        Assert.Equal("Auflage A1 besteht bereits.", K.Auflage.Rename("A2", "A1", cs)(0))
        Assert.Equal({"", ""}, K.Auflage.Rename("A2", "A3", cs))
        Assert.Equal("Staub", K.Auflage.Bezeichnung("A3", cs))
        ' AddSpezifikation stores a text that Spezifikation reads back for the same ID.
        Assert.Equal("", K.Auflage.AddSpezifikation("A3", "nachts", U, cs))
        Assert.Equal("nachts", K.Auflage.Spezifikation("A3", cs))
        ' A1 has no PenAufl reference here, so Delete succeeds and the card is gone.
        Assert.Equal({"", ""}, K.Auflage.Delete("A1", cs))
        Assert.False(K.Auflage.IsExisting("A1", cs))
    End Sub

    <Fact> Public Sub Delete_RefusedWhileReferenced_RenameFollows()
        Dim cs = TestDb.NewDb("Stamm", "PenAufl")
        ' The card is saved with an ID only; the PenAufl row inserted next makes A1 referenced.
        Call New K.Auflage.Item With {.ID = "A1"}.Save(U, cs)
        TestDb.Exec(cs, "INSERT INTO PenAufl (ID, LC) VALUES ('A1','N')")
        ' A PenAufl row with this ID blocks the delete with the references message.
        Assert.Equal("Bei Auflage A1 sind Referenzen vorhanden. Satz kann nicht entfernt werden.", K.Auflage.Delete("A1", cs)(0))
        ' Renaming is still allowed while referenced, and it rewrites PenAufl.ID to A9.
        Assert.Equal({"", ""}, K.Auflage.Rename("A1", "A9", cs))
        Assert.Equal("A9", TestDb.One(cs, "SELECT ID FROM PenAufl"))
        ' The label still reads "A1" after renaming: the card saved without Bezeichnung yields its
        ' old ID, and renaming changes the key but not that text.
        Assert.Equal("A1", K.Auflage.Bezeichnung("A9", cs))
    End Sub

    ' ---------------------------------------------------------------- Auftrag, Basis

    <Fact> Public Sub WorkOrders()
        Dim cs = TestDb.NewDb("Stamm", "ProjRessource", "Stunden", "Faktura")
        For Each z In {"Z1", "Z2"}
            Dim it As New K.Auftrag.Item With {.ID = z, .Bereich = "B1", .Bezeichnung = "Auftrag " & z}
            ' Auftrag cards are stored in Stamm under area B1; each Save here returns "".
            Assert.Equal("", it.Save(U, cs))
        Next
        Dim again As New K.Auftrag.Item With {.ID = "Z1", .Bereich = "B1", .Bezeichnung = "Neu"}
        ' Saving Z1 again updates the card instead of adding one: the count stays at 2 and "Neu"
        ' is read back.
        Assert.Equal("", again.Save(U, cs))
        ' The area is required, and its absence is what gets reported.
        Assert.Equal("ID Bereich nicht definiert.", New K.Auftrag.Item With {.ID = "Z9"}.Save(U, cs))
        Assert.Equal(2, K.Auftrag.GetItems("B1", False, cs).Rows.Count)
        Assert.Equal("Neu", K.Auftrag.GetItem("B1", "Z1", False, cs).Bezeichnung)
        ' There are no Stunden or Faktura rows yet, so the open work comes to 0.
        Assert.Equal(0.0, K.Auftrag.OffeneArbeiten("B1", "Z1", cs))
        ' SaveRessource writes a ProjRessource row with rate 120 for Z2, which the rename below
        ' has to carry along.
        Dim r As New K.Auftrag.Item With {.ID = "Z2", .Bereich = "B1", .ProjRessourceID = "R1", .ProjRessourceStdSatz = "120"}
        Assert.Equal("", r.SaveRessource(U, cs))
        TestDb.Exec(cs, "INSERT INTO Stunden (ID, BEREICH, AUFTRAG, KONTO, MENGE, ANSATZ, VERBUCHT, LC) VALUES ('S1','B1','Z2','K1',2,100,'N','N')")
        ' Auftrag.Rename takes the area, the old ID and the new ID, and refuses a target that
        ' already exists.
        Assert.Equal("Auftrag Z1 besteht bereits.", K.Auftrag.Rename("B1", "Z2", "Z1", cs)(0))
        ' Renaming Z2 to Z3 rewrites AUFTRAG in both ProjRessource and Stunden, as the next two
        ' checks show.
        Assert.Equal({"", ""}, K.Auftrag.Rename("B1", "Z2", "Z3", cs))
        Assert.Equal("Z3", TestDb.One(cs, "SELECT AUFTRAG FROM ProjRessource"))
        Assert.Equal("Z3", TestDb.One(cs, "SELECT AUFTRAG FROM Stunden"))
        Assert.True(K.Auftrag.IsExisting("Z3", "B1", cs))
        ' Copy takes source, target and area; Z1, Z3 and Z4 then make three cards in B1.
        Assert.Equal({"", ""}, K.Auftrag.Copy("Z3", "Z4", "B1", U, cs))
        Assert.Equal(3, K.Auftrag.GetItems("B1", False, cs).Rows.Count)
    End Sub

    <Fact> Public Sub OffeneArbeiten_SumsOpenHoursOfBillableCustomersAndOpenInvoices()
        Dim cs = TestDb.NewDb("Stamm", "Stunden", "Faktura")
        ' The customers K1 and K2 differ only in VCODE ('V' against 'I'), which decides whether
        ' their hours count.
        TestDb.Exec(cs, "INSERT INTO Stamm (TYP, ID, BEREICH, VCODE, LC) VALUES ('K','K1','B1','V','N')")
        TestDb.Exec(cs, "INSERT INTO Stamm (TYP, ID, BEREICH, VCODE, LC) VALUES ('K','K2','B1','I','N')")
        TestDb.Exec(cs, "INSERT INTO Stunden (ID, BEREICH, AUFTRAG, KONTO, MENGE, ANSATZ, VERBUCHT, LC) VALUES ('S1','B1','Z1','K1',3,100,'N','N')")
        TestDb.Exec(cs, "INSERT INTO Stunden (ID, BEREICH, AUFTRAG, KONTO, MENGE, ANSATZ, VERBUCHT, LC) VALUES ('S2','B1','Z1','K1',1,100,'J','N')")
        TestDb.Exec(cs, "INSERT INTO Stunden (ID, BEREICH, AUFTRAG, KONTO, MENGE, ANSATZ, VERBUCHT, LC) VALUES ('S3','B1','Z1','K2',5,100,'N','N')")
        TestDb.Exec(cs, "INSERT INTO Faktura (ID, BEREICH, AUFTRAG, VCODE, BETRAG, VERBUCHT, LC) VALUES ('F1','B1','Z1','V',50,'N','N')")
        ' Worked example: 350 = S1 (3 × 100 = 300, VERBUCHT 'N', customer K1 with 'V') + invoice
        ' F1 (50, VERBUCHT 'N'); S2 drops out because it is booked ('J'), and S3 (5 × 100) because
        ' K2 has VCODE 'I'.
        Assert.Equal(350.0, K.Auftrag.OffeneArbeiten("B1", "Z1", cs))
    End Sub

    <Fact> Public Sub Basis_SqlSelectAndExistence()
        Dim cs = TestDb.NewDb("Stamm", "Bereich")
        ' SqlSelect only builds text: TYP and BEREICH are inserted as literals, rows with LC 'J'
        ' are excluded and rows are sorted by ID.
        Assert.Equal("Select ID, BEZ, GULTIGVON, GULTIGBIS From Stamm Where TYP='Z' And BEREICH='B1' And LC<>'J' Order By ID", K.Basis.SqlSelect("Z", "B1"))
        ' An Auftrag is saved as a Stamm row with TYP 'Z', so the generated select finds Z1 in B1.
        Call New K.Auftrag.Item With {.ID = "Z1", .Bereich = "B1"}.Save(U, cs)
        Assert.Equal("Z1", TestDb.One(cs, K.Basis.SqlSelect("Z", "B1")))
        ' One returns Nothing when the query yields no row.
        Assert.Null(TestDb.One(cs, K.Basis.SqlSelect("Z", "B2")))
        Call New K.Bereich.Item With {.ID = "B1", .ModulID = "RAPP"}.Save(U, cs)
        Assert.True(K.Auftrag.IsExisting("Z1", "B1", cs))
        Assert.False(K.Auftrag.IsExisting("Z9", "B1", cs))
        ' Bereich.IsExisting is keyed by ID and module together, so B1 exists for RAPP but not for
        ' BAKO.
        Assert.True(K.Bereich.IsExisting("B1", "RAPP", cs))
        Assert.False(K.Bereich.IsExisting("B1", "BAKO", cs))
        ' Name returns the ID "B1" here, since no Bezeichnung was saved.
        Assert.Equal("B1", K.Bereich.Name("B1", "RAPP", cs))
    End Sub

    ' ---------------------------------------------------------------- Finanzkonto

    <Fact> Public Sub FinanceAccounts()
        Dim cs = TestDb.NewDb("Stamm", "Buchung", "FibuBuchung", "Adresse", "InventarKlasse")
        Assert.Equal("", New K.Finanzkonto.Item With {.ID = "3000", .Bezeichnung = "Löhne"}.Save(U, cs))
        Assert.Equal("", New K.Finanzkonto.Item With {.ID = "3100", .Bezeichnung = "Material"}.Save(U, cs))
        Assert.Equal("ID nicht definiert", New K.Finanzkonto.Item().Save(U, cs))
        Dim items As New K.Finanzkonto.Items()
        items.Read("", "ID", cs)
        Assert.Equal(2, items.List.Count)
        ' Save filled ME with "CHF" although the item did not set it.
        Assert.Equal("CHF", TestDb.One(cs, "SELECT ME FROM Stamm WHERE ID='3000'"))
        ' Copy duplicates 3100 as 3200 together with its Bezeichnung.
        Assert.Equal({"", ""}, K.Finanzkonto.Copy("3100", "3200", U, cs))
        Assert.Equal("Material", K.Finanzkonto.KontoName("3200", cs))
        ' The booking refers to account 3000 in both KONTO and HKTO, so a rename must rewrite both
        ' columns.
        TestDb.Exec(cs, "INSERT INTO Buchung (ID, KONTO, HKTO, LC) VALUES ('B1','3000','3000','N')")
        Assert.Equal("Finanzkonto 3100 besteht bereits.", K.Finanzkonto.Rename("3000", "3100", cs)(0))
        Assert.Equal({"", ""}, K.Finanzkonto.Rename("3000", "3000.01", cs))
        Assert.Equal("3000.01", TestDb.One(cs, "SELECT KONTO FROM Buchung"))
        Assert.Equal("3000.01", TestDb.One(cs, "SELECT HKTO FROM Buchung"))
        Assert.True(K.Finanzkonto.IsExisting("3000.01", cs))
        ' The booking still refers to 3000.01, so deleting that account is refused, while 3200,
        ' with no references, is deleted.
        Assert.Equal("Bei Konto 3000.01 sind Referenzen vorhanden. Satz kann nicht entfernt werden.", K.Finanzkonto.Delete("3000.01", cs)(0))
        Assert.Equal({"", ""}, K.Finanzkonto.Delete("3200", cs))
        Assert.False(K.Finanzkonto.IsExisting("3200", cs))
    End Sub

    ' ---------------------------------------------------------------- Baurecht

    <Fact> Public Sub AmtsstellenPerModuleAndArea()
        Dim cs = TestDb.NewDb("Baurecht", "Adresse", "MyInternCode")
        TestDb.Exec(cs, "INSERT INTO Adresse (ID, BEZ1, LC) VALUES ('ADR1','Bauamt','N')")
        TestDb.Exec(cs, "INSERT INTO Adresse (ID, BEZ1, LC) VALUES ('ADR2','Amt für Umwelt','N')")
        Dim st = K.Baurecht.BaurechtCd.Amtsstelle
        ' Baurecht.Save takes the module, the area, the referenced ID and the kind of entry.
        Assert.Equal("", K.Baurecht.Save("BAKO", "B1", "ADR1", st, U, cs))
        Assert.Equal("", K.Baurecht.Save("BAKO", "B1", "ADR2", st, U, cs))
        ' Saving ADR2 a second time returns "" without adding a row; GetItems still lists two.
        Assert.Equal("", K.Baurecht.Save("BAKO", "B1", "ADR2", st, U, cs))
        Assert.Equal("ID2 nicht definiert", K.Baurecht.Save("BAKO", "B1", "", st, U, cs))
        Dim t = K.Baurecht.GetItems("BAKO", "B1", st, cs)
        ' The order ADR2, ADR1 is neither ID order nor insertion order; it matches the BEZ1 names,
        ' "Amt für Umwelt" before "Bauamt".
        Assert.Equal({"ADR2", "ADR1"}, t.Rows.Cast(Of DataRow).Select(Function(r) r("ID").ToString()).ToArray())
        ' Delete removes one assignment, identified by module, area, referenced ID and kind.
        Assert.Equal("", K.Baurecht.Delete("BAKO", "B1", "ADR2", st, cs))
        Assert.Equal(1, K.Baurecht.GetItems("BAKO", "B1", st, cs).Rows.Count)
        ' For the kind Aufgabe, the referenced ID is a MyInternCode entry of group BAUAUFGABE, and
        ' GetItems returns its BEZ.
        TestDb.Exec(cs, "INSERT INTO MyInternCode (ID, GRUPPE, BEZ, LC) VALUES ('T1','BAUAUFGABE','Prüfen','N')")
        Assert.Equal("", K.Baurecht.Save("BAKO", "B1", "T1", K.Baurecht.BaurechtCd.Aufgabe, U, cs))
        Assert.Equal("Prüfen", K.Baurecht.GetItems("BAKO", "B1", K.Baurecht.BaurechtCd.Aufgabe, cs).Rows(0)("BEZ"))
    End Sub

    ' ---------------------------------------------------------------- Bereich

    <Fact> Public Sub BusinessAreas()
        Dim cs = TestDb.NewDb("Bereich", "Stamm", "Stunden", "Buchung", "Faktura", "ProjRessource", "StdSatz")
        ' Bereich cards are keyed by ID together with the module.
        Assert.Equal("", New K.Bereich.Item With {.ID = "B1", .ModulID = "RAPP", .Bezeichnung = "Eins"}.Save(U, cs))
        Assert.Equal("", New K.Bereich.Item With {.ID = "B2", .ModulID = "RAPP", .Bezeichnung = "Zwei"}.Save(U, cs))
        ' A card without ModulID is refused with the MODUL message.
        Assert.Equal("MODUL nicht definiert", New K.Bereich.Item With {.ID = "B3"}.Save(U, cs))
        Assert.Equal(2, K.Bereich.GetBereiche("RAPP", cs).Rows.Count)
        TestDb.Exec(cs, "INSERT INTO Stamm (TYP, ID, BEREICH, LC) VALUES ('Z','Z1','B1','N')")
        ' This Buchung row is soft-deleted (LC 'J'), yet the rename below still moves it to the
        ' new area.
        TestDb.Exec(cs, "INSERT INTO Buchung (ID, BEREICH, MODUL, LC) VALUES ('X1','B1','RAPP','J')")
        ' Bereich.Rename takes the old ID, the new ID and the module; a target that already exists
        ' is refused.
        Assert.Equal("Datensatz B2 besteht bereits.", K.Bereich.Rename("B1", "B2", "RAPP", cs)(0))
        Assert.Equal({"", ""}, K.Bereich.Rename("B1", "B3", "RAPP", cs))
        Assert.Equal("B3", TestDb.One(cs, "SELECT BEREICH FROM Stamm WHERE ID='Z1'"))
        Assert.Equal("B3", TestDb.One(cs, "SELECT BEREICH FROM Buchung"))
        Assert.Equal("Eins", K.Bereich.Name("B3", "RAPP", cs))
        TestDb.Exec(cs, "INSERT INTO Stunden (ID, BEREICH, LC) VALUES ('S1','B3','N')")
        ' A Stunden row using B3 blocks its deletion; B2 has no references and is deleted.
        Assert.Equal("Für B3 sind Referenzen vorhanden. Satz kann nicht entfernt werden.", K.Bereich.Delete("B3", "RAPP", cs)(0))
        Assert.Equal({"", ""}, K.Bereich.Delete("B2", "RAPP", cs))
        Assert.False(K.Bereich.IsExisting("B2", "RAPP", cs))
    End Sub

    ' ---------------------------------------------------------------- Codierung

    <Fact> Public Sub TextEncodings()
        ' GetCodes needs no database and returns six entries, the first of them with an empty ID.
        Dim l = K.Codierung.GetCodes()
        Assert.Equal(6, l.Count)
        Dim first = CType(l(0), gecko.Lib.Runtime.myItems)
        Assert.Equal("", first.strID)
        Assert.Equal("Windows Default", first.strBEZ)
    End Sub

    ' ---------------------------------------------------------------- Gebäude

    ''' <summary>Tables from the library's catalogue; the GWR source/date fields of heating slot 1
    ''' (GWAERSCEH1, GWAERDATH1) are added as Data.Update does.</summary>
    Private Shared Function ObjekteDb(ParamArray tables() As String) As String
        Dim cs = TestDb.NewDb(tables)
        If tables.Contains("Gebaeude") Then
            For Each f In {"GWAERSCEH1", "GWAERDATH1"}
                ' A field is added only when it is missing, and a failing DbFieldAdd fails the
                ' test at once.
                If Not gecko.Lib.Data.Db.DbFieldExists("Gebaeude", f, cs) Then Assert.True(gecko.Lib.Data.Db.DbFieldAdd("Gebaeude", f, "Text", 10, cs))
            Next
        End If
        Return cs
    End Function

    ''' <summary>Building G1 (EGID 123, parcel P1) with entrances E1 (main, 01) and E2 (02) and
    ''' dwellings W1 on E1 and W2 on E2; streets S1/S2.</summary>
    Private Shared Function BuildingDb(ParamArray extra() As String) As String
        ' The caller's extra tables are appended to the five tables that every building test
        ' needs.
        Dim cs = ObjekteDb({"Gebaeude", "GebEingang", "Wohnung", "Strasse", "Parzelle"}.Concat(extra).ToArray())
        TestDb.Exec(cs, "INSERT INTO Parzelle (ID, BEZ, HAUSNR, GBKREISNR, LC) VALUES ('P1','Dorfstrasse','1','0','N')")
        TestDb.Exec(cs, "INSERT INTO Strasse (ID, STRNAME1, SPLZ, SPLZNAME, LC) VALUES ('S1','Dorfstrasse','8000','Zürich','N')")
        TestDb.Exec(cs, "INSERT INTO Strasse (ID, STRNAME1, SPLZ, SPLZNAME, LC) VALUES ('S2','Bachweg','8000','Zürich','N')")
        Dim g As New K.Gebäude.Item With {.GebäudeID = "G1", .GebVersNr = "100", .EidgGebIdentifikator = "123", .ParzelleID = "P1",
                                          .Kategorie = "1080", .Klasse = "1274", .Status = "1001", .KoordinateE = 2600000, .KoordinateN = 1200000}
        ' SaveVersion4 with request None returns "" for this complete building.
        Assert.Equal("", g.SaveVersion4(K.Gebäude.Item.SaveRequestVersion4.None, U, cs))
        ' nr counts from 1 and supplies EingangsNr, HausNr, street S1 or S2, the dwelling ID and
        ' EWID, so E1 is number 1 on Dorfstrasse and E2 is number 2 on Bachweg.
        Dim nr = 0
        For Each e In {"E1", "E2"}
            nr += 1
            Dim ei As New K.GebEingang.Item With {.EingangsID = e, .GebäudeID = "G1", .EingangsNr = nr.ToString(), .Status = "2004",
                                                  .HausNr = nr.ToString(), .StrassenID = "S" & nr, .StrassenameLang = If(nr = 1, "Dorfstrasse", "Bachweg")}
            Assert.Equal("", ei.Save(False, U, cs))
            ' Dwelling W1 or W2 is written straight onto the entrance just saved, with WHGNR and
            ' EWID both equal to nr.
            TestDb.Exec(cs, "INSERT INTO Wohnung (ID, GEBID, EINGID, EDID, EWID, WHGNR, WSTAT, WKCHE, WAZIM, LC) VALUES ('W" & nr & "','G1','" & e & "','','" & nr & "','" & nr & "','3004','1','3','N')")
        Next
        Return cs
    End Function

    <Fact> Public Sub Entrances_SaveListDeactivate()
        Dim cs = BuildingDb()
        ' An entrance without a building is refused.
        Assert.Equal("ID Gebäude nicht definiert.", New K.GebEingang.Item With {.EingangsID = "E9"}.Save(False, U, cs))
        Assert.Equal(2, K.GebEingang.GetItems("G1", "", True, cs).Rows.Count)
        ' EingangsNr "1" comes back two digits wide as "01".
        Assert.Equal("01", K.GebEingang.Haupteingang("G1", cs))
        ' After 01 and 02 the next free number is "03".
        Assert.Equal("03", K.GebEingang.NextEingangsNr("G1", cs))
        ' Deactivating E2 soft-deletes it and moves its dwelling W2 to the remaining entrance E1.
        Assert.Equal({"", ""}, K.GebEingang.Deaktivieren("G1", "E2", cs))
        Assert.Equal("J", TestDb.One(cs, "SELECT LC FROM GebEingang WHERE ID='E2'"))
        Assert.Equal("E1", TestDb.One(cs, "SELECT EINGID FROM Wohnung WHERE ID='W2'"))
        ' E1 is now the only active entrance, so deactivating it is refused.
        Assert.Equal("Der letzte Gebäudeeingang kann nicht gelöscht werden.", K.GebEingang.Deaktivieren("G1", "E1", cs)(0))
        Assert.Equal({"", ""}, K.GebEingang.Reaktivieren("G1", "E2", cs))
        Assert.Equal("N", TestDb.One(cs, "SELECT LC FROM GebEingang WHERE ID='E2'"))
    End Sub

    <Fact> Public Sub BuildingParcelLinks()
        Dim cs = ObjekteDb("GebKataster", "Parzelle", "Gebaeude")
        TestDb.Exec(cs, "INSERT INTO Gebaeude (ID, GEBNR, EGID, LC) VALUES ('G1','100','123','N')")
        For Each p In {"P1", "P2"}
            TestDb.Exec(cs, "INSERT INTO Parzelle (ID, BEZ, HAUSNR, LC) VALUES ('" & p & "','Dorfstrasse','1','N')")
            ' Each link has its own ID (KP1, KP2) and ties G1 to one parcel.
            Assert.Equal("", New K.GebParzelle.Item With {.ID = "K" & p, .GebäudeID = "G1", .ParzelleID = p}.Save(U, cs))
        Next
        ' ParzelleID is required.
        Assert.Equal("ID Parzelle nicht definiert.", New K.GebParzelle.Item With {.ID = "K3", .GebäudeID = "G1"}.Save(U, cs))
        Dim items As New K.GebParzelle.Items()
        ' The filter is a raw condition on GebKataster.GEBID.
        items.Read("GebKataster.GEBID='G1'", "", cs)
        Assert.Equal(2, items.List.Count)
        ' A link's Adresse is the parcel's BEZ and HAUSNR joined by a space.
        Assert.Equal("Dorfstrasse 1", items.List(0).Adresse)
        Assert.True(K.GebParzelle.IsExisting("G1", "P1", cs))
        ' Delete works by link ID, while IsExisting asks by building and parcel.
        Assert.Equal("", K.GebParzelle.Delete("KP1", cs))
        Assert.False(K.GebParzelle.IsExisting("G1", "P1", cs))
    End Sub

    <Fact> Public Sub ResidentsPerDwelling_Kostenmieten()
        Dim cs = ObjekteDb("GwrZuweisung", "Wohnung", "Adresse", "Gebaeude", "Parzelle", "GebEingang", "KeyPlanGebRel", "KeyNr")
        TestDb.Exec(cs, "INSERT INTO Parzelle (ID, BEZ, HAUSNR, LC) VALUES ('P1','Dorfstrasse','1','N')")
        TestDb.Exec(cs, "INSERT INTO Gebaeude (ID, GEBNR, PARZNR, LC) VALUES ('G1','100','P1','N')")
        ' W1 has KOSTENMIETE '1', rent 1000, 2 rooms and 60 m²; both residents below share its
        ' EDID 0 and EWID 1.
        TestDb.Exec(cs, "INSERT INTO Wohnung (ID, GEBID, EDID, EWID, KOSTENMIETE, NETTOMIETZINS, WAZIM, WAREA, WSTWK, WBEZ, LC) VALUES ('W1','G1','0','1','1',1000,2,60,'3100','','N')")
        TestDb.Exec(cs, "INSERT INTO Adresse (ID, BEZ1, STEINKOMMEN, STVERMOEGEN, LC) VALUES ('A1','Hans Muster','30000','0','N')")
        TestDb.Exec(cs, "INSERT INTO Adresse (ID, BEZ1, STEINKOMMEN, STVERMOEGEN, LC) VALUES ('A2','Eva Muster','10000','0','N')")
        ' Notizen is stored in the NOTIZ column, as the next check reads.
        Dim t1 As New K.GebZuweisung.Item With {.GebäudeID = "G1", .AdressID = "A1", .EDID = "0", .EWID = "1", .KennungCd = K.GebZuweisung.Kennung.Bewohner, .Notizen = "Schlüssel beim Hauswart"}
        Assert.Equal("", t1.Save(U, cs))
        Assert.Equal("Schlüssel beim Hauswart", TestDb.One(cs, "SELECT NOTIZ FROM GwrZuweisung WHERE ADRESSID='A1'"))
        ' A2 lives in the same dwelling as a subtenant.
        Dim t2 As New K.GebZuweisung.Item With {.GebäudeID = "G1", .AdressID = "A2", .EDID = "0", .EWID = "1", .KennungCd = K.GebZuweisung.Kennung.Untermiete}
        Assert.Equal("", t2.Save(U, cs))
        ' Without AdressID the item is refused.
        Assert.Equal("ID Kontakt nicht definiert.", New K.GebZuweisung.Item With {.GebäudeID = "G1"}.Save(U, cs))
        TestDb.Exec(cs, "INSERT INTO KeyPlanGebRel (ID, PLANID, GEBID, LC) VALUES ('R1','PL1','G1','N')")
        TestDb.Exec(cs, "INSERT INTO KeyNr (ID, PLANID, LC) VALUES ('KEY1','PL1','N')")
        ' SetMieter gets from key KEY1 through plan PL1 and KeyPlanGebRel to G1, after which A1's
        ' KENNUNG reads "1".
        Assert.Equal("", K.GebZuweisung.SetMieter("A1", "KEY1", U, cs))
        Assert.Equal("1", TestDb.One(cs, "SELECT KENNUNG FROM GwrZuweisung WHERE ADRESSID='A1'"))
        ' Z9 duplicates A2's assignment but is soft-deleted, so it must not be counted.
        TestDb.Exec(cs, "INSERT INTO GwrZuweisung (ID, GEBID, EDID, EWID, ADRESSID, KENNUNG, LC) VALUES ('Z9','G1','0','1','A2','0','J')")
        Dim p As New K.Mandant.CurrentParameter()
        Dim t As DataTable
        Try
            ' The factor is set to 4 only around the call and reset in Finally.
            p.KostemieteFaktorMietzinse = 4
            t = K.GebZuweisung.Kostenmieten(True, p, cs)
        Finally
            p.KostemieteFaktorMietzinse = 0
        End Try
        ' One row, for the single dwelling W1.
        Assert.Equal(1, t.Rows.Count)
        ' Two persons, A1 and A2; the soft-deleted Z9 row is not counted.
        Assert.Equal(2, CInt(t.Rows(0)("Personen HH")))
        ' The note counts A2 as one unapproved subtenant and ends with a line feed.
        Assert.Equal("- Wohnung enthält 1 unbewilligte Untermieter." & vbLf, t.Rows(0)("Hinweis"))
        Dim steuer = K.GebZuweisung.ErfassungslisteSteueramt(cs)
        ' The tax list has two rows, matching the two active assignments.
        Assert.Equal(2, steuer.Rows.Count)
        ' Delete takes the ID that t1 carries after Save.
        Assert.Equal({"", ""}, K.GebZuweisung.Delete(t1.ID, cs))
        Assert.False(K.GebZuweisung.IsExisting("G1", "A1", cs))
    End Sub

    <Fact> Public Sub BuildingCard_CopyDeactivateRename()
        Dim cs = BuildingDb()
        ' Copy takes the source, the new ID and the new GebVersNr; the fourth argument is left
        ' empty.
        Assert.Equal({"", ""}, K.Gebäude.Copy("G1", "G2", "4711", "", U, cs))
        Dim g2 = K.Gebäude.GetItem("G2", cs)
        Assert.Equal("4711", g2.GebVersNr)
        ' The EGID is not carried into the copy, whereas the entrances and dwellings are, two of
        ' each.
        Assert.Equal("", g2.EidgGebIdentifikator)
        Assert.Equal("2", TestDb.One(cs, "SELECT COUNT(*) FROM GebEingang WHERE GEBID='G2'"))
        Assert.Equal("2", TestDb.One(cs, "SELECT COUNT(*) FROM Wohnung WHERE GEBID='G2'"))
        ' Copying an unknown building fails with a message in element 0.
        Assert.Equal("Gebäude konnte in der gecko Datenbank nicht gefunden werden.", K.Gebäude.Copy("G9", "G3", "1", "", U, cs)(0))
        Assert.Equal({"", ""}, K.Gebäude.Deaktivieren("G2", cs))
        Assert.Equal("J", TestDb.One(cs, "SELECT LC FROM Gebaeude WHERE ID='G2'"))
        ' 'N' sorts after 'J', so MAX(LC) = 'J' shows that no dwelling of G2 is left at 'N'.
        Assert.Equal("J", TestDb.One(cs, "SELECT MAX(LC) FROM Wohnung WHERE GEBID='G2'"))
        ' A deactivated building is no longer returned by GetItem.
        Assert.Null(K.Gebäude.GetItem("G2", cs))
        ' RenameGebäudeID takes the old ID, then the new one; the entrances follow and the EGID is
        ' kept.
        Assert.Equal("", K.Gebäude.RenameGebäudeID("G1", "G7", False, False, cs))
        Assert.Equal("2", TestDb.One(cs, "SELECT COUNT(*) FROM GebEingang WHERE GEBID='G7'"))
        Assert.Equal("123", K.Gebäude.GetItem("G7", cs).EidgGebIdentifikator)
    End Sub

    <Fact> Public Sub BuildingLookups()
        Dim cs = BuildingDb()
        Assert.Equal("G1", K.Gebäude.GetIdByEGID("123", cs))
        ' An unknown EGID gives "".
        Assert.Equal("", K.Gebäude.GetIdByEGID("999", cs))
        Assert.Equal(2, K.Gebäude.AnzahlWohnungen("G1", cs))
        ' Searching by street and house number returns GebVersNr and EGID, in that order.
        Assert.Equal({"100", "123"}, K.Gebäude.FindGebäude("Dorfstrasse", "1", cs))
        ' The coordinates come back as doubles, E first, then N.
        Assert.Equal({2600000.0, 1200000.0}, K.Gebäude.KoordinatenEN("G1", cs))
    End Sub

    <Fact> Public Sub MainEntranceAndAddress_WithTwoEntrances()
        Dim cs = BuildingDb()
        Dim h = K.Gebäude.GetHaupteingang("G1", "", cs)
        ' With an empty second argument, the main entrance found is E1, number 01.
        Assert.Equal("E1", h.GebäudeEingangID)
        ' The address is the entrance's street and house number, then the street's SPLZ and
        ' SPLZNAME.
        Assert.Equal("Dorfstrasse 1, 8000 Zürich", h.Adresse)
        Assert.Equal("Dorfstrasse 1, 8000 Zürich", K.Gebäude.Adresse("G1", cs))
    End Sub

    <Fact> Public Sub SetBAGID_ReturnsEntranceError()
        Dim cs = TestDb.NewDb("GebEingang")
        ' With DBADID removed from GebEingang, SetBAGID cannot complete its entrance part; the
        ' test expects the error back as a non-empty string rather than as an exception.
        Assert.True(gecko.Lib.Data.Db.DbFieldDelete("GebEingang", "DBADID", cs))
        TestDb.Exec(cs, "INSERT INTO GebEingang (ID, GEBID, LC) VALUES ('E1','G1','N')")
        Assert.NotEqual("", K.Gebäude.SetBAGID("G1", False, True, cs))
    End Sub

    <Fact> Public Sub GwrChecks()
        Dim cs = BuildingDb()
        ' All dwellings are removed, and G1 still passes both checks.
        TestDb.Exec(cs, "DELETE FROM Wohnung")
        Dim p As New K.Mandant.CurrentParameter()
        Assert.Equal("", K.Gebäude.CheckQualiAnforderung("G1", p, cs, False))
        Assert.Equal("", K.Gebäude.CheckQualiAnforderungMerkmalskatalog4("G1", p, cs))
        ' G2 has no Kategorie and no entrance, which gives the two findings checked next.
        Dim g2 As New K.Gebäude.Item With {.GebäudeID = "G2", .GebVersNr = "200", .ParzelleID = "P1", .Status = "1004", .JahrBau = "1990"}
        g2.SaveVersion4(K.Gebäude.Item.SaveRequestVersion4.None, U, cs)
        Dim r = K.Gebäude.CheckQualiAnforderung("G2", p, cs, False)
        ' The older check starts each finding with "- " and ends it with a new line; the version 4
        ' check returns the bare text.
        Assert.True(r.Contains("- Gebäude 200: Kategorie zuweisen." & Environment.NewLine))
        Assert.True(r.Contains("- Gebäudeeingang nicht definiert."))
        ' The version 4 check reports only the category, not the missing entrance.
        Assert.Equal("Gebäude 200: Kategorie zuweisen.", K.Gebäude.CheckQualiAnforderungMerkmalskatalog4("G2", p, cs))
        ' a planned building with only a renovation year
        Dim g3 As New K.Gebäude.Item With {.GebäudeID = "G3", .GebVersNr = "300", .ParzelleID = "P1", .Status = "1001", .Kategorie = "1020", .Klasse = "1110", .JahrRenovation = "2020"}
        g3.SaveVersion4(K.Gebäude.Item.SaveRequestVersion4.None, U, cs)
        Dim jahrMsg = "Gebäude 300: Jahr (Bau, Umbau oder Abbruch) bei projektierten, bewilligten oder in Bau befindlichen Gebäuden nicht möglich."
        ' G3 has a Kategorie and a Klasse, so the year message is its only finding.
        Assert.Equal(jahrMsg, K.Gebäude.CheckQualiAnforderungMerkmalskatalog4("G3", p, cs))
        Assert.Contains("- " & jahrMsg, K.Gebäude.CheckQualiAnforderung("G3", p, cs, False))
    End Sub

    <Fact> Public Sub PlausiWärmeerzeugerUndQuelle()
        ' An empty generator and source pass; the other cases fix which pairs need a source,
        ' forbid one or accept it.
        Assert.Equal("", K.Gebäude.PlausiWärmeerzeugerUndQuelle("", ""))
        Assert.Equal("", K.Gebäude.PlausiWärmeerzeugerUndQuelle("7400", "7500"))
        Assert.Equal("Angabe einer Energiequelle erforderlich.", K.Gebäude.PlausiWärmeerzeugerUndQuelle("7410", "7500"))
        Assert.Equal("Angabe der Energiequelle für Wärmepumpen nicht möglich.", K.Gebäude.PlausiWärmeerzeugerUndQuelle("7410", "7530"))
        Assert.Equal("", K.Gebäude.PlausiWärmeerzeugerUndQuelle("7430", "7520"))
        Assert.Equal("Angabe der Energiequelle für Heizkessel nicht möglich.", K.Gebäude.PlausiWärmeerzeugerUndQuelle("7430", "7570"))
    End Sub

    <Fact> Public Sub ImportBfsFiles()
        Dim cs = ObjekteDb("Gebaeude", "GebEingang", "Wohnung", "Strasse", "Parzelle", "ParzMutation", "v_plz")
        ' A uniquely named folder under the temp path keeps runs apart from one another.
        Dim dir = Path.Combine(Path.GetTempPath(), "kA21_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim T = vbTab
        '           EGID  EPROID GESTNR GPBABID GBAGID GDENR  GEGRID  GGBKR GPARZ GEBNR GBEZ ...
        File.WriteAllLines(Path.Combine(dir, "geb.txt"), {
            "1001" & T & T & T & T & T & "261" & T & "CH1" & T & "0" & T & "55" & T & "7" & T & "Haus A" & T & "1" & T & "2600000" & T & "1200000" & T & T & T & T & T & T & T & T & "1004" & T & "1021" & T & "1110" & T & "1980",
            "1002" & T & T & T & T & T & "261" & T & "CH2" & T & "0" & T & "12a" & T & "8" & T & "Haus B"})
        '           EGID EDID DESTNR DBABID DBAGID DBADID GGDENR DSTAT DSTR DEINR DSTRANR DSTRID DADRC DPLZ4 DPLZZ
        File.WriteAllLines(Path.Combine(dir, "ein.txt"), {
            "1001" & T & "0" & T & T & T & T & T & "261" & T & "1004" & T & "Dorfstrasse" & T & "5" & T & T & "900" & T & T & "8000" & T & "00",
            "1002" & T & "0" & T & T & T & T & T & "261" & T & "1004" & T & "Bachweg" & T & "2"})
        '           EGID EWID WEDID WESTNR WBABID WBAGID WBAWID WBADID GGDENR WHGNR WSTWK WEINR WBEZ WSTAT WBAUJ WABBJ WAZIM WAREA WKCHE
        File.WriteAllLines(Path.Combine(dir, "whg.txt"), {
            "1001" & T & "1" & T & "0" & T & T & T & T & T & T & "261" & T & "1" & T & "3100" & T & T & "EG" & T & "3004" & T & "1980" & T & T & "4" & T & "90" & T & "1"})
        Dim imp As New K.Gebäude.Import(New K.Mandant.CurrentParameter(), U, cs)
        ' GetFile reads the building, entrance and dwelling files, which are tab-separated in the
        ' column order noted above.
        Dim r = imp.GetFile(Path.Combine(dir, "geb.txt"), Path.Combine(dir, "ein.txt"), Path.Combine(dir, "whg.txt"))
        Assert.Equal("", r.ErrorMessage)
        ' Both building rows are loaded, although 1002's parcel number is not numeric.
        Assert.Equal(2, r.DataTableBuilding.Rows.Count)
        Using sw As New StreamWriter(Path.Combine(dir, "prot.txt"))
            For Each row As DataRow In r.DataTableBuilding.Rows
                ' SaveData returns "" for both rows; 1002's problem is written to the protocol and
                ' to GebäudeListeWithError instead.
                Assert.Equal("", imp.SaveData(row, r.DataTableEntrance, r.DataTableDwelling, sw, False, False))
            Next
        End Using
        ' Building 1001 takes GEBNR 7 as GebVersNr, class 1110 and parcel 55, and parcel 55 is
        ' created.
        Dim g = K.Gebäude.GetItemByEGID("1001", cs)
        Assert.Equal("7", g.GebVersNr)
        Assert.Equal("1110", g.Klasse)
        Assert.Equal("55", g.ParzelleID)
        Assert.Equal("1", TestDb.One(cs, "SELECT COUNT(*) FROM GebEingang WHERE GEBID='" & g.GebäudeID & "'"))
        Assert.Equal("1", TestDb.One(cs, "SELECT COUNT(*) FROM Wohnung WHERE GEBID='" & g.GebäudeID & "'"))
        Assert.True(K.Parzelle.IsExisting("55", cs))
        ' Only 1002, whose GPARZ is "12a", is listed as failed.
        Assert.Equal({"1002"}, imp.GebäudeListeWithError.Cast(Of String).ToArray())
        Assert.True(File.ReadAllText(Path.Combine(dir, "prot.txt")).Contains("Kataster-Nr. nicht nummerisch"))
        ' The temporary folder is deleted with all its files.
        Directory.Delete(dir, True)
    End Sub

    <Fact> Public Sub MigrationToMerkmalskatalog4()
        Dim cs = ObjekteDb("Gebaeude")
        ' G1 and G2 carry values only in the older fields, and G3 has GHEIZ "-".
        TestDb.Exec(cs, "INSERT INTO Gebaeude (ID, GHEIZ, GENHZ, GENWW, GWWV, LC) VALUES ('G1','7101','7201','7201','1','N')")
        TestDb.Exec(cs, "INSERT INTO Gebaeude (ID, GHEIZ, GENHZ, GENWW, GWWV, GWAERZ2, LC) VALUES ('G2','7101','7203','7204','1','7410','N')")
        TestDb.Exec(cs, "INSERT INTO Gebaeude (ID, GHEIZ, GENHZ, GENWW, GWWV, LC) VALUES ('G3','-','7201','7201','1','N')")
        ' The migration fills the version 4 fields from the older ones and returns "".
        Assert.Equal("", K.Gebäude.Migration.GwrMerkmaleVersion4(cs))
        Assert.Equal("7530", TestDb.One(cs, "SELECT GHEN1 FROM Gebaeude WHERE ID='G1'"))
        Assert.Equal("1", TestDb.One(cs, "SELECT GWW1 FROM Gebaeude WHERE ID='G1'"))
        Assert.Equal("7610", TestDb.One(cs, "SELECT GWAERZW1 FROM Gebaeude WHERE ID='G2'"))
        Assert.Equal("7560", TestDb.One(cs, "SELECT GENW1 FROM Gebaeude WHERE ID='G2'"))
        ' A GHEIZ of "-" becomes "7100".
        Assert.Equal("7100", TestDb.One(cs, "SELECT GHEIZ FROM Gebaeude WHERE ID='G3'"))
        Dim old = TestDb.NewDb("Gebaeude")
        ' A second database without the GVOL field makes the migration refuse, with a message
        ' asking for a database update.
        Assert.True(gecko.Lib.Data.Db.DbFieldDelete("Gebaeude", "GVOL", old))
        Assert.Equal("Um die GWR Merkmale Version 4 zu ergänzen, müssen Sie vorgängig die Datenbank aktualisieren.", K.Gebäude.Migration.GwrMerkmaleVersion4(old))
    End Sub

    <Fact> Public Sub CodeListsAndLabels()
        Dim kat = K.Gebäude.Kategorien(True)
        ' Kategorien(True) gives "code - text" values and leaves out 1021, which the False variant
        ' includes.
        Assert.True(kat.Any(Function(x) x.Key = "1020" AndAlso x.Value = "1020 - Gebäude mit ausschliesslicher Wohnnutzung"))
        Assert.False(kat.Any(Function(x) x.Key = "1021"))
        Assert.True(K.Gebäude.Kategorien(False).Any(Function(x) x.Key = "1021"))
        ' NameKategorie returns the bare name, and an unknown code gives "".
        Assert.Equal("Sonderbau", K.Gebäude.NameKategorie("1080", False))
        Assert.Equal("", K.Gebäude.NameKategorie("9999", True))
        Assert.Equal("1110", K.Gebäude.Klassen(False, True)(0).Key)
        Assert.Equal("Heizöl", K.Gebäude.EnergieträgerToList().Single(Function(x) x.Key = "7530").Value)
    End Sub

    ' ---------------------------------------------------------------- Gemeinde

    <Fact> Public Sub MunicipalityCodes()
        Dim cs = TestDb.NewDb("v_gemeinde", "Adresse")
        ' Every Save in this test uses KindOfImport.KeinImport.
        Dim none = K.Gemeinde.Item.KindOfImport.KeinImport
        ' Municipality IDs are integers.
        Assert.Equal("", New K.Gemeinde.Item With {.Gemeinde_ID = 261, .Gemeinde_Name = "Zürich", .Gemeinde_Kanton = "ZH", .Gemeinde_KantonID = 1}.Save(none, U, cs))
        Assert.Equal("", New K.Gemeinde.Item With {.Gemeinde_ID = 351, .Gemeinde_Name = "Bern", .Gemeinde_Kanton = "BE", .Gemeinde_KantonID = 2}.Save(none, U, cs))
        Assert.Equal("ID nicht definiert.", New K.Gemeinde.Item().Save(none, U, cs))
        Assert.Equal("Zürich", K.Gemeinde.Name(261, cs))
        Assert.Equal(2, K.Gemeinde.LoadCodes(cs).Rows.Count)
        Assert.True(K.Gemeinde.GemeindeIdIsUnique(261, cs))
        ' Adresse stores BUERGER_GEMEINDE_ID as the text '351', and Delete(351) still finds the
        ' reference.
        TestDb.Exec(cs, "INSERT INTO Adresse (ID, BUERGER_GEMEINDE_ID, LC) VALUES ('A1','351','N')")
        Assert.Equal("Bei Eintrag 351 sind Referenzen vorhanden. Satz kann nicht entfernt werden.", K.Gemeinde.Delete(351, cs)(0))
        Assert.Equal({"", ""}, K.Gemeinde.Delete(261, cs))
        ' After deletion, Name returns "" rather than Nothing.
        Assert.Equal("", K.Gemeinde.Name(261, cs))
    End Sub

End Class
