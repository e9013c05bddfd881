' Tests of the Bau area against the SQL Server stand-in.
Imports gecko.Lib.Bau

''' <summary>
''' Each test builds a database that holds only the tables it names and passes the returned string
''' `cs` to every call. It seeds input rows with SQL and then calls the Bau library. Results are
''' read back with `Rows` and `One`. Every library call under test signals success with an empty
''' string, or with an array of empty strings, so most asserts compare against "".
''' </summary>
Public Class BauTests

    ' ---- test data helpers (SQL only for rows the jobs read, never for what they write) ----
    Private Shared Function Params() As gecko.Lib.Karteien.Mandant.CurrentParameter
        ' The four milestone step numbers for intake, approval, start and end of construction.
        ' `Basis.FolgeNrNext` and `Statuskontrolle.GetLastStatus` compare these with the FOLGE
        ' values in PenPos, so tests that seed PenPos must use these same numbers. Each call
        ' returns a new object, so a test may change its copy freely.
        Return New gecko.Lib.Karteien.Mandant.CurrentParameter With {.BakoBauEingang = "01", .BakoBauBewilligung = "05", .BakoBauBeginn = "08", .BakoBauEnde = "09"}
    End Function
    ''' <summary>
    ''' Creates a case in area 01 through the library's own Save, not through SQL. This gives the
    ''' header row the defaults that Save fills in.
    ''' </summary>
    Private Shared Function NewDossier(cs As String, id As String, bez As String, Optional summe2 As Double = 0) As String()
        ' `HasBaustatistik` follows `summe2`: a nonzero sum marks the case for the building
        ' statistic, and the default of 0 leaves it unmarked. `NewProjekt` relies on this before
        ' it calls `AddBaustatProject1`.
        Dim it As New Dossier.Item With {.Bereich = "01", .ID = id, .Bezeichnung = bez, .DatumEingang = "10.01.2024", .Bausumme2 = summe2, .HasBaustatistik = summe2 > 0}
        ' True is the new-record flag. The update in `Dossier_Save_GetItem` passes False.
        Return it.Save(True, "admin", cs)
    End Function
    Private Shared Sub Adresse(cs As String, id As String, name As String)
        ' Seeds a person address whose ID, BEZ, BEZ1 and NACHNAME all carry the given name. Later
        ' tests check that this BEZ is copied into PenAdr and that it appears in the mail body.
        TestDb.Exec(cs, "INSERT INTO Adresse (ID, TYP, BEZ, BEZ1, NACHNAME, VORNAME, STRASSE, PLZ, ORT, LC) VALUES ('" & id & "','P','" & name & "','" & name & "','" & name & "','Hans','Weg 1','8000','Zürich','N')")
    End Sub
    Private Shared Sub Parz(cs As String, fall As String, ParamArray ids() As String)
        ' Asserting inside the helper makes a failed parcel setup fail the test at its cause. It
        ' does not surface later as a wrong count. The sub-number is always "00".
        Assert.Equal("", Parzellen.Add(fall, "00", ids, "admin", cs))
    End Sub

    <Fact> Public Sub Dossier_Save_GetItem()
        Dim cs = TestDb.NewDb("PenKopf", "BauPRO")
        Assert.Equal({"", ""}, NewDossier(cs, "2024-001", "EFH Muster"))
        Assert.Equal({"", ""}, NewDossier(cs, "2024-002", "MFH Beispiel"))
        ' The header is read with SQL to check the defaults that Save wrote. These are not exposed
        ' on `Dossier.Item`.
        Dim r = Rows(cs, "SELECT ZNR, ABSCHLUSS, DATUM FROM PenKopf WHERE ID='2024-001'")
        Assert.Equal("00", r.Rows(0)("ZNR").ToString.Trim) : Assert.Equal("N", r.Rows(0)("ABSCHLUSS").ToString.Trim)
        ' DATUM gets today's date even though `DatumEingang` was set to a fixed day. So DATUM
        ' holds the save date, not the intake date.
        Assert.Equal(Date.Today.ToString("dd.MM.yyyy"), r.Rows(0)("DATUM").ToString.Trim)
        Assert.Equal("EFH Muster", Dossier.GetItem("2024-001", "00", cs).Bezeichnung)
        Assert.Equal("MFH Beispiel", Dossier.GetItem("2024-002", "00", cs).Bezeichnung)
        ' An ID with no header row yields Nothing rather than an empty item.
        Assert.Null(Dossier.GetItem("2024-003", "00", cs))
        Assert.True(Dossier.IsExisting("2024-002", "00", cs))
        Assert.Equal("MFH Beispiel", Dossier.Bezeichnung("2024-002", "00", cs))
        Dim its As New Dossier.Items
        ' Empty filter and sort arguments read every case, here both of the saved ones.
        its.Read("", "", cs)
        Assert.Equal(2, its.List.Count)
        ' An item without ID is refused, and the reason comes back in the first element of Save's
        ' result.
        Assert.Equal("FALLID nicht definiert", New Dossier.Item With {.Bereich = "01"}.Save(True, "admin", cs)(0))
        ' an update keeps the status the Statuskontrolle maintains
        TestDb.Exec(cs, "UPDATE PenKopf SET ABSCHLUSS='E' WHERE ID='2024-001'")
        Dim u = Dossier.GetItem("2024-001", "00", cs) : u.Bezeichnung = "EFH Neu"
        ' Save(False) is the update path. The status set directly in the table must survive it,
        ' which the next assert checks.
        Assert.Equal({"", ""}, u.Save(False, "admin", cs))
        Assert.Equal("E", Dossier.StatusAktuell("2024-001", "00", cs))
        Assert.Equal("EFH Neu", Dossier.Bezeichnung("2024-001", "00", cs))
    End Sub

    <Fact> Public Sub Dossier_Listendaten()
        ' The parcel and building tables back the list helpers. PenEins backs the objection count.
        Dim cs = TestDb.NewDb("PenKopf", "PenParz", "PenParzGeb", "PenEins")
        NewDossier(cs, "2024-001", "EFH")
        Parz(cs, "2024-001", "A1", "A2")
        ' Three building rows on parcel A1 with GEBNR 15, 12, 15. The random suffix keeps each
        ' GEBID distinct, so the duplicate number 15 is a genuine second row, not a key clash.
        For Each g In {"15", "12", "15"}
            TestDb.Exec(cs, "INSERT INTO PenParzGeb (FALLID, ZNR, PARZNR, GEBID, GEBNR, LC) VALUES ('2024-001','00','A1','G" & g & Guid.NewGuid.ToString("N").Substring(0, 4) & "','" & g & "','N')")
        Next
        ' With True the parcels come back as an SQL IN-list in parentheses. With False they come
        ' back as a plain comma list.
        Assert.Equal("('A1', 'A2')", Dossier.GetBauParzellen1("2024-001", "00", True, cs))
        Assert.Equal("A1,A2", Dossier.GetBauParzellen1("2024-001", "00", False, cs))
        Assert.Equal({"A1", "A2"}, Dossier.GetBauParzellen("2024-001", "00", cs))
        ' Duplicates collapse and numbers are sorted: rows 15, 12, 15 give "12,15".
        Assert.Equal("12,15", Dossier.GebäudeNrn("2024-001", "00", False, cs))
        ' the next file in the sorted set keeps a number the previous file ends with
        TestDb.Exec(cs, "INSERT INTO PenParzGeb (FALLID, ZNR, PARZNR, GEBID, GEBNR, LC) VALUES ('2024-002','00','A1','G15X','15','N')")
        ' `GebäudeVersNr` loads the building numbers of all cases once, and `GebäudeVersNrFall`
        ' then looks cases up in that loaded set. Both rows for number 15 must therefore exist
        ' before this call.
        Dim vers = Dossier.GebäudeVersNr(cs)
        ' Case 2024-001 yields "12,15" and 2024-002 yields "15". The second case keeps the 15 that
        ' ends the first case's list instead of losing it.
        Assert.Equal("12,15|15", Dossier.GebäudeVersNrFall("2024-001", "00", vers) & "|" & Dossier.GebäudeVersNrFall("2024-002", "00", vers))
        ' A case without parcels gives a one-element array holding "", not an empty array.
        Assert.Equal({""}, Dossier.GetBauParzellen("2024-002", "00", cs))
        ' Three objections, two with STNAHME 0 and one with STNAHME 1.
        For Each e In {"0", "0", "1"}
            TestDb.Exec(cs, "INSERT INTO PenEins (FALLID, ZNR, ID, STNAHME, ERLEDIGT, LC) VALUES ('2024-001','00','E" & Guid.NewGuid.ToString("N").Substring(0, 4) & "','" & e & "','N','N')")
        Next
        ' Only the two rows with STNAHME 0 are counted. `Einsprachen_Add` shows that the boolean
        ' flag of `Einsprachen.Add` is what sets STNAHME to 1.
        Assert.Equal(2, CInt(Dossier.AnzahlEinsprachen("2024-001", "00", cs)))
    End Sub

    <Fact> Public Sub Dossier_Fristgutschrift()
        ' PenVern holds the returned consultations and PenEins the settled objections. SollStdDt
        ' is the working-day table the credit is counted against.
        Dim cs = TestDb.NewDb("PenVern", "PenEins", "SollStdDt")
        ' only returned consultations count: AMT2 has a date but is not back
        TestDb.Exec(cs, "INSERT INTO PenVern (FALLID, ZNR, ID, TYP, RETOUR, RETOURDT, LC) VALUES ('2024-001','00','AMT1','E','J','09.02.2024','N')")
        TestDb.Exec(cs, "INSERT INTO PenVern (FALLID, ZNR, ID, TYP, RETOUR, RETOURDT, LC) VALUES ('2024-001','00','AMT2','E','N','12.02.2024','N')")
        ' Fri 02.02.2024 to Fri 09.02.2024, both counted: 6 working days
        Assert.Equal(6L, Dossier.GutschriftVernehmlassung("2024-001", "00", "02.02.2024", False, cs))
        ' When the start lies after the only return date, the credit is 0 rather than negative.
        Assert.Equal(0L, Dossier.GutschriftVernehmlassung("2024-001", "00", "31.03.2024", False, cs))
        ' With the flag True, the end date comes from settled objections. None exist yet, so the
        ' credit is 0.
        Assert.Equal(0L, Dossier.GutschriftVernehmlassung("2024-001", "00", "02.02.2024", True, cs))
        ' A settled objection on the Wednesday after the Friday start.
        TestDb.Exec(cs, "INSERT INTO PenEins (FALLID, ZNR, ID, STNAHME, ERLEDIGT, ERLEDIGTDT, LC) VALUES ('2024-001','00','E1','0','J','07.02.2024','N')")
        ' Friday, Monday, Tuesday, Wednesday, both ends counted: 4 working days.
        Assert.Equal(4L, Dossier.GutschriftVernehmlassung("2024-001", "00", "02.02.2024", True, cs))
        ' with two dates the latest counts: Mon 10.03.2025 to Wed 19.03.2025
        For Each dt In {"14.03.2025", "19.03.2025"}
            ' The row IDs include the date, so the two rows per table don't share a key.
            TestDb.Ins(cs, "PenVern", "FALLID, ZNR, ID, TYP, RETOUR, RETOURDT", "'2025-001','00','A" & dt & "','E','J','" & dt & "'")
            TestDb.Ins(cs, "PenEins", "FALLID, ZNR, ID, STNAHME, ERLEDIGT, ERLEDIGTDT", "'2025-001','00','E" & dt & "','0','J','" & dt & "'")
        Next
        ' Monday to the Wednesday of the following week, both ends counted: 5 + 3 = 8 working
        ' days. The earlier return date in the same week would give fewer.
        Assert.Equal(8L, Dossier.GutschriftVernehmlassung("2025-001", "00", "10.03.2025", False, cs))
        ' The objection dates match the consultation dates, so the True flag also yields 8.
        Assert.Equal(8L, Dossier.GutschriftVernehmlassung("2025-001", "00", "10.03.2025", True, cs))
    End Sub

    <Fact> Public Sub Dossier_Verfahren_einrichten()
        Dim cs = TestDb.NewDb("PenKopf", "PenPos", "PenPosFolge", "PenVern", "PenAufgabe", "KPunkt", "Baurecht", "Adresse", "MyInternCode")
        NewDossier(cs, "2024-001", "EFH")
        ' Only step 02 of module BAKO, area 01 is defined. `AddTermin` needs such a KPunkt row to
        ' write a PenPos position.
        TestDb.Exec(cs, "INSERT INTO KPunkt (MODUL, BEREICH, ID, FOLGE, BEZ, VERANTW, LC) VALUES ('BAKO','01','K02','02','Vorprüfung','admin','N')")
        Assert.Equal("", Dossier.AddTermin("2024-001", "00", "01", "02", "15.02.2024", "", "admin", cs))
        Assert.Equal("15.02.2024", One(cs, "SELECT DATUM FROM PenPos WHERE FALLID='2024-001' AND FOLGE='02'"))
        ' Step 07 has no KPunkt row, so `AddTermin` refuses it with a message instead of writing a
        ' position.
        Assert.Equal("Verfahrensschritt nicht hinterlegt.", Dossier.AddTermin("2024-001", "00", "01", "07", "15.02.2024", "", "admin", cs))
        Adresse(cs, "AMT1", "Bauamt") : Adresse(cs, "AMT2", "Feuerpolizei")
        For Each a In {"AMT1", "AMT2"}
            ' Baurecht rows in group Amtsstelle link area 01 to the two authorities.
            ' `AddAmtsstellen` reads these links.
            TestDb.Exec(cs, "INSERT INTO Baurecht (MODUL, ID, ID2, GRUPPE, LC) VALUES ('BAKO','01','" & a & "','Amtsstelle','N')")
        Next
        Assert.Equal("", Dossier.AddAmtsstellen("2024-001", "00", "01", "admin", cs))
        ' Each linked authority becomes a consultation row of type E that is not yet sent.
        Assert.Equal("2", One(cs, "SELECT COUNT(*) FROM PenVern WHERE TYP='E' AND VERSAND='N'"))
        ' A second call must not duplicate the existing consultations, so the total stays at 2.
        Assert.Equal("", Dossier.AddAmtsstellen("2024-001", "00", "01", "admin", cs))
        Assert.Equal("2", One(cs, "SELECT COUNT(*) FROM PenVern"))
        TestDb.Exec(cs, "INSERT INTO MyInternCode (GRUPPE, ID, BEZ, LC) VALUES ('BAUAUFGABE','GEB1','Entscheidgebühr','N')")
        ' The fee code must exist both as a BAUAUFGABE code and as an Aufgabe link for the area
        ' before `AddGebührenpositionen` writes it to PenAufgabe.
        TestDb.Exec(cs, "INSERT INTO Baurecht (MODUL, ID, ID2, GRUPPE, LC) VALUES ('BAKO','01','GEB1','Aufgabe','N')")
        Assert.Equal("", Dossier.AddGebührenpositionen("2024-001", "00", "01", "admin", cs))
        Assert.Equal("GEB1", One(cs, "SELECT ID FROM PenAufgabe WHERE FALLID='2024-001'"))
    End Sub

    <Fact> Public Sub Dossier_Statuskontrolle()
        Dim cs = TestDb.NewDb("PenKopf", "PenPos", "BauPRO", "PenStatus", "Akte", "AkteFlow", "AkteJour", "PenAufgabe", "KPunkt")
        NewDossier(cs, "2024-001", "EFH") : NewDossier(cs, "2024-002", "MFH")
        ' The case is put into status E directly, because `Update` is given E as the old status.
        TestDb.Exec(cs, "UPDATE PenKopf SET ABSCHLUSS='E' WHERE ID='2024-001'")
        ' Arguments after the area are the old status, the new status and the date. The new status
        ' goes to ABSCHLUSS, the old one is kept in STATUSALT, and the date lands in VERLAM.
        Assert.Equal({"", ""}, Dossier.Statuskontrolle.Update("2024-001", "00", "01", "E", "V", "01.03.2024", "admin", cs))
        Dim r = Rows(cs, "SELECT ABSCHLUSS, STATUSALT, VERLAM FROM PenKopf WHERE ID='2024-001'")
        Assert.Equal("V", r.Rows(0)("ABSCHLUSS").ToString.Trim) : Assert.Equal("E", r.Rows(0)("STATUSALT").ToString.Trim)
        Assert.Equal("01.03.2024", r.Rows(0)("VERLAM").ToString.Trim)
        ' only approved cases can be extended
        Assert.Equal("Es können nur bewilligte Gesuche verlängert werden.", Dossier.Statuskontrolle.Update("2024-002", "00", "01", "N", "V", "01.03.2024", "admin", cs)(0))
        ' A refused change leaves the current status as it was.
        Assert.Equal("N", Dossier.StatusAktuell("2024-002", "00", cs))
        ' only suspended, annulled, closed or archived cases come back
        Assert.StartsWith("Es können nur annullierte", New Dossier.Statuskontrolle().Reaktivieren("2024-001", "00", "01", "V", Params(), "admin", cs)(0))
        ' Step 05 is the approval step in `Params`. This position lets `GetLastStatus` derive E
        ' from the milestones.
        TestDb.Exec(cs, "INSERT INTO PenPos (FALLID, ZNR, FOLGE, ID, BEREICH, LC) VALUES ('2024-002','00','05','K05','01','N')")
        Assert.Equal("E", Dossier.Statuskontrolle.GetLastStatus("2024-002", "00", Params(), cs))
        ' A case with no positions derives no status and gets "".
        Assert.Equal("", Dossier.Statuskontrolle.GetLastStatus("2024-001", "00", Params(), cs))
        TestDb.Exec(cs, "UPDATE PenKopf SET ABSCHLUSS='F', STATUSALT='A' WHERE ID='2024-002'")
        ' The case is in status F with A in STATUSALT.
        Assert.Equal("", New Dossier.Statuskontrolle().Reaktivieren("2024-002", "00", "01", "F", Params(), "admin", cs)(0))
        ' The result is E, not the stored A. This matches what `GetLastStatus` derived above for
        ' this case.
        Assert.Equal("E", Dossier.StatusAktuell("2024-002", "00", cs))
        ' a file suspended or annulled while approved comes back approved, and the suspension or annulment is closed
        For Each st In {"S|SISTIERT", "Z|ANNULLIERT"}
            ' Each entry pairs the ABSCHLUSS code with the file status name that `Akte.Status`
            ' records.
            Dim c = st.Split("|"c)
            TestDb.Exec(cs, "UPDATE PenKopf SET ABSCHLUSS='" & c(0) & "', STATUSALT='E' WHERE ID='2024-002'")
            ' An open suspension or annulment is recorded in the file status, so that the assert
            ' below can see reactivation close it.
            Assert.Equal("", New gecko.Lib.Akte.Status.Item With {.ModulID = "BAKO", .StatusCode = c(1), .FallID = "2024-002", .FallZNR = "00"}.Save("admin", cs))
            Assert.Equal("", New Dossier.Statuskontrolle().Reaktivieren("2024-002", "00", "01", c(0), Params(), "admin", cs)(0))
            Assert.Equal("E", Dossier.StatusAktuell("2024-002", "00", cs))
            ' Both checks must be False, meaning reactivation closed the file status that was
            ' saved in this pass.
            Assert.False(gecko.Lib.Akte.Status.IstSistiert("BAKO", "2024-002", "00", "", cs) Or gecko.Lib.Akte.Status.IstAnnulliert("BAKO", "2024-002", "00", "", cs))
        Next
    End Sub

    <Fact> Public Sub Dossier_Kopieren_Rename_Delete()
        Dim cs = TestDb.NewDb("PenKopf", "PenPos", "PenParz", "PenParzGeb", "PenAdr", "BauPRO", "Notiz", "Verfahren", "TraktandenPos", "Faktura")
        NewDossier(cs, "2024-001", "EFH")
        Parz(cs, "2024-001", "A1")
        ' A position and an address are added so that the copy can be checked on four tables, not
        ' just on the header.
        TestDb.Exec(cs, "INSERT INTO PenPos (FALLID, ZNR, FOLGE, ID, LC) VALUES ('2024-001','00','00','K00','N')")
        TestDb.Exec(cs, "INSERT INTO PenAdr (FALLID, ZNR, ID, TYP, LC) VALUES ('2024-001','00','A17','H','N')")
        Assert.Equal({"", ""}, Dossier.Kopieren("2024-001", "00", "2024-002", "admin", cs))
        For Each tb In {"PenKopf", "PenParz", "PenAdr", "PenPos"}
            ' PenKopf keys the case by ID, the other tables by FALLID.
            Dim col = If(tb = "PenKopf", "ID", "FALLID")
            Assert.Equal("1", One(cs, "SELECT COUNT(*) FROM " & tb & " WHERE " & col & "='2024-002'"))
        Next
        ' a target that exists already is refused
        Assert.NotEqual("", Dossier.Kopieren("2024-001", "00", "2024-002", "admin", cs)(0))
        ' the document folder <BakoPfadDokumente>/2024/<ID> moves along with its files
        Dim docs = Path.Combine(Path.GetTempPath(), "b6-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(docs, "2024", "2024-002"))
        File.WriteAllText(Path.Combine(docs, "2024", "2024-002", "2024-002_Plan.txt"), "x")
        ' Only the construction document path is set. The other module's path is left empty.
        Dim p = Params() : p.BakoPfadDokumente = docs : p.PekoPfadDokumente = ""
        ' The renamed target must match the folder name and the file-name prefix, as the check
        ' below shows.
        Dim rn = Dossier.Rename("2024-002", "2024-003", True, p, "", cs)
        ' The path is cleared right after the call. The object is local, and `Params` builds a
        ' fresh one for the next caller.
        p.BakoPfadDokumente = ""
        Assert.Equal("", rn(0))
        ' Both the folder and the file's case prefix now carry the new ID.
        Assert.True(File.Exists(Path.Combine(docs, "2024", "2024-003", "2024-003_Plan.txt")))
        ' The temporary folder is removed before the database checks continue.
        Directory.Delete(docs, True)
        Assert.False(Dossier.IsExisting("2024-002", "00", cs))
        ' Rename moves dependent rows too: the parcel now belongs to 2024-003.
        Assert.Equal("A1", One(cs, "SELECT ID FROM PenParz WHERE FALLID='2024-003'"))
        Assert.Equal("", Dossier.Delete("2024-003", "00", "", cs)(0))
        Assert.False(Dossier.IsExisting("2024-003", "00", cs))
        ' Delete removes the case's address rows as well as its header.
        Assert.Null(One(cs, "SELECT ID FROM PenAdr WHERE FALLID='2024-003'"))
        ' The source of the earlier copy is untouched by the rename and delete of its copy.
        Assert.True(Dossier.IsExisting("2024-001", "00", cs))
        ' splitting gives the next sub-number with the header, parcels and addresses of 00
        Dim t = Dossier.Teilen("2024-001", "", Params(), "admin", cs)
        ' `Message` and `ErrorMessage` are concatenated so that either one being non-empty fails
        ' the check. The first split of sub-number 00 yields 01.
        Assert.Equal("", t.Message & t.ErrorMessage) : Assert.Equal("01", t.NextZNR)
        Assert.True(Dossier.IsExisting("2024-001", "01", cs))
        Assert.Equal("A1", One(cs, "SELECT ID FROM PenParz WHERE FALLID='2024-001' AND ZNR='01'"))
        ' Splitting is tied to the status of sub-number 00, and status A is outside what `Teilen`
        ' accepts.
        TestDb.Exec(cs, "UPDATE PenKopf SET ABSCHLUSS='A' WHERE ID='2024-001' AND ZNR='00'")
        Assert.StartsWith("Es können nur eingegangene", Dossier.Teilen("2024-001", "", Params(), "admin", cs).Message)
    End Sub

    <Fact> Public Sub Dossier_CreateMail()
        Dim cs = TestDb.NewDb("PenKopf", "PenAdr", "PenParz", "PenParzGeb", "Adresse", "MyInternCode", "BauPRO", "v_land")
        For Each f In {"2024-001", "2024-002"}
            ' Each case carries a distinct `Bauvorhaben` so that each mail body can be matched to
            ' its own case.
            Assert.Equal({"", ""}, New Dossier.Item With {.Bereich = "01", .ID = f, .Bezeichnung = "B" & f, .Bauvorhaben = "Vorhaben " & f}.Save(True, "admin", cs))
        Next
        Adresse(cs, "A17", "Muster")
        ' A one-digit sub-number "0" is stored as "00". `DossierAdressen_Save` checks the same
        ' padding with "1" becoming "01", and without it the mail for "00" would not find this
        ' address.
        Assert.Equal("", New DossierAdressen.Item With {.FallID = "2024-001", .FallZNR = "0", .AdressID = "A17", .Gruppe = "H"}.Save(True, "admin", cs))
        Dim m = Dossier.CreateMail("2024-001", "00", Params(), cs)
        ' The subject is "Baugesuch " followed by the case ID.
        Assert.Equal("Baugesuch 2024-001", m(0))
        ' The body contains the spaced heading, the case's `Bauvorhaben` and the name of the group
        ' H address.
        Assert.Contains("B A U M E L D U N G", m(1)) : Assert.Contains("Vorhaben 2024-001", m(1)) : Assert.Contains("Muster", m(1))
        Dim m2 = Dossier.CreateMail("2024-002", "00", Params(), cs)
        ' The second case has no addresses, so the other case's address name must not leak into
        ' its body.
        Assert.Equal("Baugesuch 2024-002", m2(0)) : Assert.Contains("Vorhaben 2024-002", m2(1)) : Assert.DoesNotContain("Muster", m2(1))
    End Sub

    <Fact> Public Sub DossierAdressen_Save()
        Dim cs = TestDb.NewDb("PenAdr", "Adresse", "Besitzer")
        Adresse(cs, "A17", "Muster") : Adresse(cs, "A18", "Planer")
        Assert.Equal("", New DossierAdressen.Item With {.FallID = "2024-001", .FallZNR = "1", .AdressID = "A17", .Gruppe = "H"}.Save(True, "admin", cs))
        Assert.Equal("", New DossierAdressen.Item With {.FallID = "2024-001", .FallZNR = "1", .AdressID = "A18", .Gruppe = "V"}.Save(True, "admin", cs))
        ' The address name is copied from Adresse into the PenAdr row. The sub-number "1" is
        ' stored as "01".
        Assert.Equal("Muster", One(cs, "SELECT BEZ FROM PenAdr WHERE ID='A17' AND ZNR='01'"))
        Assert.Equal("A17", DossierAdressen.Bauherrschaft("2024-001", "01", cs))
        ' Group H is returned as `Bauherrschaft` and group V as `Planverfasser`.
        Assert.Equal("A18", DossierAdressen.Planverfasser("2024-001", "01", cs))
        ' a landowner needs a parcel
        Assert.Equal("PARZNR nicht definiert", New DossierAdressen.Item With {.FallID = "2024-001", .FallZNR = "1", .AdressID = "A17", .Gruppe = "U"}.Save(True, "admin", cs))
        Dim its As New DossierAdressen.Items
        ' `Read1` takes a raw SQL condition, qualified with the table name.
        its.Read1("PenAdr.FALLID='2024-001'", "", cs)
        ' The refused group U address was not written, so two rows remain.
        Assert.Equal(2, its.List.Count)
        Assert.Equal("", DossierAdressen.Delete("2024-001", "1", "A18", "V", "", cs))
        ' Once the group V row is deleted, the lookup returns "" rather than failing.
        Assert.Equal("", DossierAdressen.Planverfasser("2024-001", "01", cs))
    End Sub

    <Fact> Public Sub Grundeigentuemer_Add()
        Dim cs = TestDb.NewDb("PenParz", "PenAdr", "Besitzer", "Adresse", "Parzelle", "ParzRechte")
        Parz(cs, "2024-001", "A1", "A2")
        For Each a In {"A17", "A18", "A19"}
            Adresse(cs, a, "Eigner" & a)
        Next
        ' Parcel and owner rows are the source that `Grundeigentümer.Add` reads for each parcel of
        ' the case.
        TestDb.Exec(cs, "INSERT INTO Parzelle (ID, BEZ, LC) VALUES ('A1','Wiese','N')")
        TestDb.Exec(cs, "INSERT INTO Parzelle (ID, BEZ, LC) VALUES ('A2','Acker','N')")
        TestDb.Exec(cs, "INSERT INTO Besitzer (ID, ID2, ANTEILNENNER, ANTEILZAEHLER, GULTIGBIS, LC) VALUES ('A1','A17',1,1,'-','N')")
        ' Parcel A2 has two owners with denominator 2 and numerator 1 each, that is half shares.
        TestDb.Exec(cs, "INSERT INTO Besitzer (ID, ID2, ANTEILNENNER, ANTEILZAEHLER, GULTIGBIS, LC) VALUES ('A2','A18',2,1,'-','N')")
        TestDb.Exec(cs, "INSERT INTO Besitzer (ID, ID2, ANTEILNENNER, ANTEILZAEHLER, GULTIGBIS, LC) VALUES ('A2','A19',2,1,'-','N')")
        ' One landowner row of type U per owner and parcel: A17 on A1, then A18 and A19 on A2,
        ' three rows in all.
        Assert.Equal("", Grundeigentümer.Add("2024-001", "00", "admin", cs))
        Dim r = Rows(cs, "SELECT TYP, ID, PARZNR, ANTEILZAEHLER, ANTEILNENNER FROM PenAdr ORDER BY ID")
        Assert.Equal(3, r.Rows.Count)
        Assert.Equal("U|A17|A1", r.Rows(0)("TYP").ToString.Trim & "|" & r.Rows(0)("ID").ToString.Trim & "|" & r.Rows(0)("PARZNR").ToString.Trim)
        ' Ordered by ID the third row is A19 on A2, and its share denominator 2 is copied from
        ' Besitzer.
        Assert.Equal("A2", r.Rows(2)("PARZNR").ToString.Trim) : Assert.Equal("2", r.Rows(2)("ANTEILNENNER").ToString.Trim)
        ' running it again rebuilds, it does not add
        Assert.Equal("", Grundeigentümer.Add("2024-001", "00", "admin", cs))
        ' A second run rebuilds the rows instead of appending, so the count stays at 3.
        Assert.Equal("3", One(cs, "SELECT COUNT(*) FROM PenAdr"))
        ' A case without parcels also returns "".
        Assert.Equal("", Grundeigentümer.Add("2024-009", "00", "admin", cs))
    End Sub

    <Fact> Public Sub Anstoesser()
        Dim cs = TestDb.NewDb("PenParz", "PenVern", "Besitzer", "Adresse", "Anstoss", "Parzelle", "ParzRechte")
        Parz(cs, "2024-001", "A1")
        Adresse(cs, "A20", "Nachbar") : Adresse(cs, "A21", "Nachbarin")
        ' Anstoss links parcel A1 to the adjoining parcels N1 and N2 under plan P1. Their owners
        ' A20 and A21 are the expected neighbours.
        TestDb.Exec(cs, "INSERT INTO Anstoss (ID, ID2, ANSTOSSPLAN, LC) VALUES ('A1','N1','P1','N')")
        TestDb.Exec(cs, "INSERT INTO Anstoss (ID, ID2, ANSTOSSPLAN, LC) VALUES ('A1','N2','P1','N')")
        TestDb.Exec(cs, "INSERT INTO Besitzer (ID, ID2, ANTEILNENNER, ANTEILZAEHLER, GULTIGBIS, LC) VALUES ('N1','A20',1,1,'-','N')")
        TestDb.Exec(cs, "INSERT INTO Besitzer (ID, ID2, ANTEILNENNER, ANTEILZAEHLER, GULTIGBIS, LC) VALUES ('N2','A21',1,1,'-','N')")
        Assert.Equal("", Anstösser.Add("2024-001", "00", "", "P1", "admin", cs))
        ' Neighbours are stored as consultation rows of type A, one per owner.
        Assert.Equal("2", One(cs, "SELECT COUNT(*) FROM PenVern WHERE TYP='A'"))
        ' With the last argument True, the table also carries the display columns checked below.
        Dim t = Anstösser.GetItems("2024-001", "00", cs, "", "", True)
        Assert.Equal(2, t.Rows.Count)
        Assert.True(t.Columns.Contains("Parzelle")) : Assert.True(t.Columns.Contains("EigentümerIn"))
        ' rebuilding keeps the rows already there and their dispatch date
        Assert.Equal("", Anstösser.UpdateDatumVersand("2024-001", "00", "20.02.2024", cs))
        Assert.Equal("", Anstösser.Add("2024-001", "00", "", "P1", "admin", cs))
        ' Both rows keep the dispatch date that was set before the rebuild, so the rebuild did not
        ' recreate them.
        Assert.Equal("2", One(cs, "SELECT COUNT(*) FROM PenVern WHERE TYP='A' AND VERSANDT='20.02.2024'"))
        ' an adjoining parcel outside the plan: its owners are added by hand, then removed again
        Adresse(cs, "A22", "Dritter")
        TestDb.Exec(cs, "INSERT INTO Parzelle (ID, BEZ, LC) VALUES ('N3','Wald','N')")
        TestDb.Exec(cs, "INSERT INTO Besitzer (ID, ID2, ANTEILNENNER, ANTEILZAEHLER, GULTIGBIS, LC) VALUES ('N3','A22',1,1,'-','N')")
        Assert.Equal("", Anstösser.AddGrundeigentümerAngrenzend("2024-001", "00", "A1", "N3", "P1", "admin", cs))
        ' A hand-added owner is marked with INFORM 1.
        Assert.Equal("1", One(cs, "SELECT INFORM FROM PenVern WHERE ID='A22' AND PARZNR='N3'"))
        Assert.Equal("", Anstösser.AddGrundeigentümerAngrenzend("2024-001", "00", "A1", "N3", "P1", "admin", cs))
        ' Adding the same adjoining owner again leaves a single row.
        Assert.Equal("1", One(cs, "SELECT COUNT(*) FROM PenVern WHERE ID='A22' AND PARZNR='N3'"))
        ' Without a parcel the delete is refused. This message ends in a period, unlike the one in
        ' `DossierAdressen`.
        Assert.Equal("PARZNR nicht definiert.", Anstösser.Delete("2024-001", "00", "", "A22", False, cs))
        Assert.Equal("", Anstösser.Delete("2024-001", "00", "N3", "A22", False, cs))
        ' Only the hand-added row is gone. The two plan neighbours remain.
        Assert.Equal("2", One(cs, "SELECT COUNT(*) FROM PenVern WHERE TYP='A'"))
        ' a case without parcels keeps its rows on rebuilding
        Assert.Equal("", Parzellen.Delete("2024-001", "00", "A1", cs))
        Assert.Equal("", Anstösser.Add("2024-001", "00", "", "P1", "admin", cs))
        ' With the case's only parcel removed, the rebuild has no source rows and leaves the
        ' existing neighbours as they were.
        Assert.Equal("2", One(cs, "SELECT COUNT(*) FROM PenVern WHERE TYP='A'"))
    End Sub

    <Fact> Public Sub Vernehmlassung_Update()
        Dim cs = TestDb.NewDb("PenVern", "Adresse")
        Adresse(cs, "AMT1", "Bauamt") : Adresse(cs, "AMT2", "Feuerpolizei")
        ' Arguments after the address ID are the sent date, the return date and a note. A sent
        ' date alone gives VERSAND J.
        Assert.Equal("", Vernehmlassung.Update("2024-001", "00", "AMT1", "01.02.2024", "", "-", "", "admin", cs))
        ' A return date gives RETOUR J.
        Assert.Equal("", Vernehmlassung.Update("2024-001", "00", "AMT2", "02.02.2024", "10.02.2024", "ok", "", "admin", cs))
        Assert.Equal("J", One(cs, "SELECT VERSAND FROM PenVern WHERE ID='AMT1'"))
        Assert.Equal("J", One(cs, "SELECT RETOUR FROM PenVern WHERE ID='AMT2'"))
        Assert.Equal(2, Vernehmlassung.GetItems("2024-001", "00", cs).Rows.Count)
        ' no address: nothing to do
        Assert.Equal("", Vernehmlassung.Update("2024-001", "00", "", "01.02.2024", "", "", "", "admin", cs))
        Assert.Equal("", Vernehmlassung.Delete("2024-001", "00", "AMT1", cs))
        Assert.Equal(1, Vernehmlassung.GetItems("2024-001", "00", cs).Rows.Count)
    End Sub

    <Fact> Public Sub Einsprachen_Add()
        Dim cs = TestDb.NewDb("PenEins", "Adresse")
        Adresse(cs, "A17", "Muster") : Adresse(cs, "A18", "Meier")
        ' The boolean argument sets STNAHME: False gives 0 and True gives 1. New rows start
        ' unsettled with ERLEDIGT N.
        Assert.Equal("", Einsprachen.Add("2024-001", "00", "A17", "05.02.2024", "", "txt", False, "", "admin", cs))
        Assert.Equal("", Einsprachen.Add("2024-001", "00", "A18", "06.02.2024", "", "txt", True, "", "admin", cs))
        Dim r = Rows(cs, "SELECT STNAHME, ERLEDIGT FROM PenEins WHERE ID='A17'")
        Assert.Equal("0", r.Rows(0)("STNAHME").ToString.Trim) : Assert.Equal("N", r.Rows(0)("ERLEDIGT").ToString.Trim)
        Assert.Equal("1", One(cs, "SELECT STNAHME FROM PenEins WHERE ID='A18'"))
        ' Setting the settlement date for the case must reach the STNAHME 0 row. Only that row is
        ' checked.
        Assert.Equal("", Einsprachen.UpdateDatumErledigung("2024-001", "00", "20.02.2024", cs))
        Assert.Equal("20.02.2024", One(cs, "SELECT ERLEDIGTDT FROM PenEins WHERE ID='A17'"))
        ' The address argument filters to one objector.
        Assert.Equal(1, Einsprachen.GetItems("2024-001", "00", "A18", cs).Rows.Count)
        Assert.Equal("", Einsprachen.Delete("2024-001", "00", "A18", cs))
        Assert.Equal("1", One(cs, "SELECT COUNT(*) FROM PenEins"))
    End Sub

    <Fact> Public Sub Auflagen_Add()
        Dim cs = TestDb.NewDb("PenAufl", "Stamm")
        TestDb.Exec(cs, "INSERT INTO Stamm (TYP, ID, BEZ, VIEWORDER, LC) VALUES ('O','O12','Auflage X',1,'N')")
        TestDb.Exec(cs, "INSERT INTO Stamm (TYP, ID, BEZ, VIEWORDER, LC) VALUES ('O','O13','Auflage Y',2,'N')")
        ' Frist code B resolves to the name "Baubeginn". A sent date makes `VersanCd` J, and the
        ' item is not yet settled.
        Assert.Equal("", Auflagen.Add("2024-001", "00", "O12", "Auflage X", "01.02.2024", "", "B", "", "admin", cs))
        ' A second condition with no date and frist code E, so that `GetItems` and `Delete` have
        ' two rows to tell apart.
        Assert.Equal("", Auflagen.Add("2024-001", "00", "O13", "Auflage Y", "", "", "E", "", "admin", cs))
        Dim it = Auflagen.GetItem("2024-001", "00", "O12", cs)
        Assert.Equal("Auflage X", it.Bezeichnung) : Assert.Equal("Baubeginn", it.FristenCdName)
        Assert.Equal("J|N", it.VersanCd & "|" & it.ErledigtCd)
        Assert.Equal(2, Auflagen.GetItems("2024-001", "00", cs).Rows.Count)
        ' The specification is stored per condition and read back unchanged.
        Assert.Equal("", Auflagen.AddSpezifikation("2024-001", "00", "O12", "Detail", "admin", cs))
        Assert.Equal("Detail", Auflagen.GetSpezifikation("2024-001", "00", "O12", cs))
        Assert.Equal("", Auflagen.Delete("2024-001", "00", "O13", cs))
        Assert.Equal(1, Auflagen.GetItems("2024-001", "00", cs).Rows.Count)
        ' The frist code list has exactly five entries.
        Assert.Equal(5, Auflagen.Fristencodes().Count)
    End Sub

    <Fact> Public Sub Parzellen_und_Gebaeude()
        Dim cs = TestDb.NewDb("PenParz", "PenParzGeb", "PenKopf", "Gebaeude", "GebEingang", "Strasse", "Parzelle", "Stamm", "MyInternCode")
        NewDossier(cs, "2024-001", "EFH") : NewDossier(cs, "2024-002", "Garage")
        Assert.Equal("", Parzellen.Add("2024-001", "00", {"A1", "A2"}, "admin", cs))
        Assert.Equal("", Parzellen.Add("2024-002", "00", {"A1"}, "admin", cs))
        ' `GetGesuche` runs from a parcel to every case that lists it, here both cases.
        Assert.Equal(2, Parzellen.GetGesuche("A1", cs).Rows.Count)
        TestDb.Exec(cs, "INSERT INTO Gebaeude (ID, PARZNR, GEBNR, EGID, GSTAT, LC) VALUES ('G1','A1','12','0','1004','N')")
        TestDb.Exec(cs, "INSERT INTO Gebaeude (ID, PARZNR, GEBNR, EGID, GSTAT, LC) VALUES ('G2','A2','15','190002','1004','N')")
        Assert.Equal(2, Parzellen.GetItems("2024-001", "00", cs).Count)
        Assert.True(Parzellen.IsExisting("2024-001", "00", "A2", cs))
        ' The building ID and its number are given explicitly. The boolean is True in both calls.
        Assert.Equal("", Gebäude.Add("2024-001", "00", "A1", "G1", "12", True, "admin", cs))
        Assert.Equal("", Gebäude.Add("2024-001", "00", "A2", "G2", "15", True, "admin", cs))
        Dim t = Gebäude.ToTable("2024-001", "00", cs)
        Assert.Equal(2, t.Rows.Count)
        ' The table lists the building with number 12 before the one with number 15.
        Assert.Equal("12", t.Rows(0)("GEBNR").ToString)
        Assert.Equal("", Parzellen.Delete("2024-001", "00", "A2", cs))
        ' Deleting a parcel leaves the case with one.
        Assert.Equal(1, Parzellen.GetItems("2024-001", "00", cs).Count)
        ' an empty parcel list takes the case's parcels (2024-002: A1), new buildings only for the product's work code
        TestDb.Exec(cs, "UPDATE PenKopf SET PRODUKT='P1' WHERE ID='2024-002'")
        ' The product's Stamm entry points to work code A4, and that code's label is the same
        ' work-type text that the statistic tests pass directly.
        TestDb.Ins(cs, "Stamm", "TYP, ID, BEREICH, GRUPPE1", "'C','P1','01','A4'")
        TestDb.Ins(cs, "MyInternCode", "GRUPPE, ID, BEZ", "'BFSARBEIT','A4','4 - Neubau ohne Abbruch'")
        ' G3 stands on A1, the case's parcel, and G4 on A3, which the case does not list.
        TestDb.Ins(cs, "Gebaeude", "ID, PARZNR, GEBNR, EGID, GSTAT", "'G3','A1','13','0','1001'")
        TestDb.Ins(cs, "Gebaeude", "ID, PARZNR, GEBNR, EGID, GSTAT", "'G4','A3','14','0','1001'")
        For Each g In {"G1", "G2", "G3", "G4"}
            ' Every building gets one entrance row.
            TestDb.Ins(cs, "GebEingang", "ID, GEBID, EINGNR", "'E" & g & "','" & g & "','1'")
        Next
        ' An empty parcel array makes `Add` use the case's own parcels, so only buildings on A1
        ' qualify. Buildings on A2 and A3 are not added.
        Assert.Equal("", Gebäude.Add("2024-002", "00", New String() {}, "admin", cs))
        ' The result holds G1 and G3, the two buildings on A1. G1 is there even though it has a
        ' different GSTAT from G3.
        Assert.Equal({"G1", "G3"}, Rows(cs, "SELECT GEBID FROM PenParzGeb WHERE FALLID='2024-002' ORDER BY GEBID").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString.Trim).ToArray)
    End Sub

    <Fact> Public Sub Basis_Meilensteine_und_Kosten()
        Dim cs = TestDb.NewDb("PenPos", "PenAufgabe", "MyInternCode")
        Dim p = Params()
        ' With no positions the intake step is allowed next, while approval is not.
        Assert.True(gecko.Lib.Bau.Basis.FolgeNrNext("2024-001", "00", p.BakoBauEingang, p, cs))
        Assert.False(gecko.Lib.Bau.Basis.FolgeNrNext("2024-001", "00", p.BakoBauBewilligung, p, cs))
        TestDb.Exec(cs, "INSERT INTO PenPos (FALLID, ZNR, FOLGE, ID, LC) VALUES ('2024-001','00','01','K01','N')")
        ' Once step 01 exists, approval becomes allowed. The end step stays refused, while an
        ' in-between step such as 03 is allowed.
        Assert.True(gecko.Lib.Bau.Basis.FolgeNrNext("2024-001", "00", p.BakoBauBewilligung, p, cs))
        Assert.False(gecko.Lib.Bau.Basis.FolgeNrNext("2024-001", "00", p.BakoBauEnde, p, cs))
        Assert.True(gecko.Lib.Bau.Basis.FolgeNrNext("2024-001", "00", "03", p, cs))
        ' 01 is the only position, so it counts as the last one.
        Assert.True(gecko.Lib.Bau.Basis.FolgeNrLast("2024-001", "00", "01", cs))
        ' OPTION2 tags each task code with the cost group it feeds.
        TestDb.Exec(cs, "INSERT INTO MyInternCode (GRUPPE, ID, BEZ, OPTION2, LC) VALUES ('BAUAUFGABE','GEB1','Entscheid','ENTSCHEID','N')")
        TestDb.Exec(cs, "INSERT INTO MyInternCode (GRUPPE, ID, BEZ, OPTION2, LC) VALUES ('BAUAUFGABE','KAN1','Kanal','KANAL1','N')")
        TestDb.Exec(cs, "INSERT INTO PenAufgabe (FALLID, ZNR, ID, BETRAG, AKONTO, LC) VALUES ('2024-001','00','GEB1',100,0,'N')")
        TestDb.Exec(cs, "INSERT INTO PenAufgabe (FALLID, ZNR, ID, BETRAG, AKONTO, LC) VALUES ('2024-001','00','GEB1',50.5,0,'N')")
        ' A KAN1 position with amount 200 and an advance of 80.
        TestDb.Exec(cs, "INSERT INTO PenAufgabe (FALLID, ZNR, ID, BETRAG, AKONTO, LC) VALUES ('2024-001','00','KAN1',200,80,'N')")
        Dim dt As New DataTable
        ' `InsertKostengruppen` writes into columns named KOSTEN01 to KOSTEN17, so the row must
        ' offer all of them.
        For i = 1 To 17
            dt.Columns.Add("KOSTEN" & i.ToString("00"))
        Next
        Dim dr = gecko.Lib.Bau.Basis.InsertKostengruppen("2024-001", "00", dt.NewRow, cs)
        ' The ENTSCHEID group sums both GEB1 amounts: 100 + 50.5 = 150.5. The expected text uses
        ' the same number format under the current culture, so the test does not depend on locale
        ' separators.
        Assert.Equal(150.5.ToString("#,##0.00"), dr("KOSTEN01").ToString)
        ' The KAN1 advance of 80 lands in KOSTEN06 and its amount of 200 in KOSTEN07.
        Assert.Equal(80.0.ToString("#,##0.00"), dr("KOSTEN06").ToString)
        Assert.Equal(200.0.ToString("#,##0.00"), dr("KOSTEN07").ToString)
        ' The two BAUAUFGABE codes seeded above.
        Assert.Equal(2, gecko.Lib.Bau.Basis.GetBauAufaben1(cs).Count)
    End Sub

    ' HeaderItem FOLGE1, FOLGE1_ID/_BEZ/_VERANTW
    <Fact> Public Sub Basis_AddAkteToGeschaeftskontrolle()
        Dim cs = TestDb.NewDb("HEADERPEN", "KPunkt", "Pendenz", "PendenzAdr", "PendenzParz", "PendenzAdrParz", "PenParz", "PenAdr", "PendenzPos", "Adresse", "Besitzer", "Parzelle", "v_land")
        ' Area BG's header names 01 as its first step. The KPunkt row for PEKO, BG and 01 supplies
        ' the ID, description and person that the new position copies.
        TestDb.Exec(cs, "INSERT INTO HEADERPEN (BEREICH, HEAD_FOLGE1, LC) VALUES ('BG','01','N')")
        TestDb.Exec(cs, "INSERT INTO KPunkt (MODUL, BEREICH, ID, FOLGE, BEZ, VERANTW, LC) VALUES ('PEKO','BG','K1','01','Eingang Gesuch','chef','N')")
        Parz(cs, "2024-001", "A1")
        Adresse(cs, "A17", "Muster")
        ' A landowner with parcel A1. Opening the file copies it as an address of type S.
        Assert.Equal("", New DossierAdressen.Item With {.FallID = "2024-001", .FallZNR = "0", .AdressID = "A17", .Gruppe = "U", .Parzelle = "A1"}.Save(False, "admin", cs))
        Assert.Equal("", gecko.Lib.Bau.Basis.AddAkteToGeschäftskontrolle("BG", "EFH Muster", "2024-001", "00", "01.02.2024", "A1", "admin", cs))
        Assert.Equal("EFH Muster", gecko.Lib.Registerkontrolle.Geschäft.Bezeichnung("2024-001", "00", "BG", cs))
        Assert.Equal("A17", One(cs, "SELECT ID FROM PendenzAdr WHERE FALLID='2024-001' AND TYP='S'"))
        Assert.Equal("A1", One(cs, "SELECT ID FROM PendenzParz WHERE FALLID='2024-001'"))
        Dim pos = Rows(cs, "SELECT FOLGE, ID, BEZ, VERANTW, DATUM FROM PendenzPos WHERE FALLID='2024-001'")
        Assert.Equal(1, pos.Rows.Count)
        ' The single position carries step 01, the KPunkt ID, its description, the responsible
        ' person and the passed date.
        Assert.Equal("01|K1|Eingang Gesuch|chef|01.02.2024", String.Join("|", pos.Rows(0).ItemArray.Select(Function(o) o.ToString.Trim)))
        ' an area without a header opens nothing and says so
        Assert.NotEqual("", gecko.Lib.Bau.Basis.AddAkteToGeschäftskontrolle("XY", "X", "2024-002", "00", "01.02.2024", "A1", "admin", cs))
        ' The refusal leaves no business record behind for area XY.
        Assert.False(gecko.Lib.Registerkontrolle.Geschäft.IsExisting("2024-002", "00", "XY", cs))
    End Sub

    ' ---- Statistik8: a case with two new buildings on parcel A1, each with an entrance and a dwelling ----
    Private Shared Function StatistikDb() As String
        ' Only the tables the statistic code reads or writes are created.
        Dim cs = TestDb.NewDb("PenKopf", "PenParz", "BauPRO", "BauBuilding", "BauBuildEnt", "BauDwelling", "BauUnbinded", "Gebaeude", "GebEingang", "Wohnung", "Strasse", "Stamm", "Parzelle")
        For Each g In {"G5", "G6"}
            ' G5 and G6 have EGID 0 and GSTAT 1001, each with one entrance and one dwelling. Their
            ' build year starts at 0, so `SetBauperiode` can be seen to fill it.
            TestDb.Exec(cs, "INSERT INTO Gebaeude (ID, PARZNR, EGID, GSTAT, GBAUJ, LC) VALUES ('" & g & "','A1','0','1001','0','N')")
            TestDb.Exec(cs, "INSERT INTO GebEingang (ID, GEBID, EGID, EDID, EINGNR, DSTAT, LC) VALUES ('E" & g & "','" & g & "','0','0','1','2001','N')")
            TestDb.Exec(cs, "INSERT INTO Wohnung (ID, GEBID, EINGID, EGID, EWID, WHGNR, WSTAT, WBAUJ, LC) VALUES ('W" & g & "','" & g & "','E" & g & "','0','0','1','3001','0','N')")
        Next
        ' G7 on the same parcel differs in EGID and GSTAT, and the statistic tests expect it never
        ' to be picked up: two buildings, two entrances.
        TestDb.Exec(cs, "INSERT INTO Gebaeude (ID, PARZNR, EGID, GSTAT, LC) VALUES ('G7','A1','190001','1004','N')")
        Return cs
    End Function
    Private Shared Sub NewProjekt(cs As String, fall As String, summe2 As Double)
        NewDossier(cs, fall, "Projekt " & fall, summe2)
        Parz(cs, fall, "A1")
        ' Registers the case as a statistic project with the work-type label. The assert stops
        ' every test that depends on a project from running without one.
        Assert.Equal("", Dossier.AddBaustatProject1(fall, "00", "4 - Neubau ohne Abbruch", Params(), "admin", cs))
    End Sub

    <Fact> Public Sub Statistik8_Projekt()
        Dim cs = StatistikDb()
        NewProjekt(cs, "2024-001", 1250000) : NewProjekt(cs, "2024-002", 480000)
        Dim r = Rows(cs, "SELECT PROJKOST, VERBUCHT, BSJAHR FROM BauPRO WHERE FALLID='2024-001'")
        ' The building sum of 1250000 is stored as 1250.0, that is in thousands. A new project is
        ' marked J and carries the year 0000.
        Assert.Equal(1250.0, CDbl(r.Rows(0)("PROJKOST"))) : Assert.Equal("J", r.Rows(0)("VERBUCHT").ToString.Trim) : Assert.Equal("0000", r.Rows(0)("BSJAHR").ToString.Trim)
        Dim it = Statistik8.Projekt.GetItem("2024-002", "00", Params(), cs)
        Assert.Equal("Projekt 2024-002", it.Bezeichnung)
        ' The arguments are the new project cost and the object code that ends up in OBJEKT. The
        ' three empty strings leave the other fields unset.
        Assert.Equal("", Statistik8.Projekt.Update("2024-002", "00", 500.5F, "", "", "", "6273", cs))
        Assert.Equal("6273", One(cs, "SELECT OBJEKT FROM BauPRO WHERE FALLID='2024-002'"))
        ' Delete returns an array, and its first element is the message.
        Assert.Equal("", Statistik8.Projekt.Delete("2024-002", "00", cs)(0))
        Assert.Null(One(cs, "SELECT FALLID FROM BauPRO WHERE FALLID='2024-002'"))
        Assert.Null(Statistik8.Projekt.GetItem("2024-002", "00", Params(), cs))
    End Sub

    ' Gebäude/Wohnung Items and the UnbindFromProject argument order
    <Fact> Public Sub Statistik8_Gebaeude()
        Dim cs = StatistikDb()
        NewProjekt(cs, "2024-001", 1250000)
        ' The two buildings on the project's parcel A1 are added. Year 0000 and work code 6001
        ' follow from the work-type label.
        Assert.Equal("", Statistik8.Gebäude.Add("2024-001", "00", "", "4 - Neubau ohne Abbruch", Params(), "admin", cs))
        Dim b = Rows(cs, "SELECT GEBID, JAHR, ArtDerArbeiten FROM BauBuilding ORDER BY GEBID")
        Assert.Equal(2, b.Rows.Count)
        Assert.Equal("G5|0000|6001", String.Join("|", b.Rows(0).ItemArray.Select(Function(o) o.ToString.Trim)))
        Assert.Equal("2", One(cs, "SELECT COUNT(*) FROM BauBuildEnt"))
        ' G6 has exactly one dwelling.
        Assert.Equal(1, Statistik8.Wohnung.GetItems("2024-001", "00", "G6", cs).Length)
        Assert.Equal(2, Statistik8.Gebäude.GetItems("2024-001", "00", Params(), cs).Length)
        ' adding again adds nothing
        Assert.Equal("", Statistik8.Gebäude.Add("2024-001", "00", "", "4 - Neubau ohne Abbruch", Params(), "admin", cs))
        Assert.Equal("2", One(cs, "SELECT COUNT(*) FROM BauBuilding"))
        ' unbinding sets project and building on the case's row for the EGID (a second call updates it)
        Assert.Equal("", Statistik8.Gebäude.UnbindFromProject("2024-001", "00", "EP1", "G5", "0", "admin", cs))
        Assert.Equal("", Statistik8.Gebäude.UnbindFromProject("2024-001", "00", "EP2", "G6", "0", "admin", cs))
        Dim u = Rows(cs, "SELECT FALLID, ZNR, EGID, EPROID, GEBID FROM BauUnbinded")
        Assert.Equal(1, u.Rows.Count)
        Assert.Equal("2024-001|00|0|EP2|G6", String.Join("|", u.Rows(0).ItemArray.Select(Function(o) o.ToString.Trim)))
        Assert.Equal("", Statistik8.Gebäude.Delete("2024-001", "00", "G6", cs))
        ' After deleting G6, one building of the case remains live.
        Assert.Equal("1", One(cs, "SELECT COUNT(*) FROM BauBuilding WHERE LC<>'J'"))
    End Sub

    <Fact> Public Sub Statistik8_Status()
        Dim cs = StatistikDb()
        NewProjekt(cs, "2024-001", 1250000)
        Statistik8.Gebäude.Add("2024-001", "00", "", "4 - Neubau ohne Abbruch", Params(), "admin", cs)
        For Each g In {"G5", "G6"}
            ' Setting the building status to 1004 also sets the entrance to 2004 and the dwelling
            ' to 3004.
            Assert.Equal("", Statistik8.Projekt.UpdateStatus(g, "1004", cs))
            Assert.Equal("1004", One(cs, "SELECT GSTAT FROM Gebaeude WHERE ID='" & g & "'"))
            Assert.Equal("2004", One(cs, "SELECT DSTAT FROM GebEingang WHERE GEBID='" & g & "'"))
            Assert.Equal("3004", One(cs, "SELECT WSTAT FROM Wohnung WHERE GEBID='" & g & "'"))
        Next
        ' an unknown status code changes only the building
        Assert.Equal("", Statistik8.Projekt.UpdateStatus("G5", "1099", cs))
        Assert.Equal("2004", One(cs, "SELECT DSTAT FROM GebEingang WHERE GEBID='G5'"))
        Assert.Equal(2, Statistik8.Projekt.RecCountGeb("2024-001", "00", "", cs))
        ' a closed project (6704) finishes every new building of the case
        TestDb.Exec(cs, "UPDATE Gebaeude SET GSTAT='1001' WHERE ID IN ('G5','G6')")
        ' Project status 6704 sets both new buildings to 1004.
        Assert.Equal("", Statistik8.Projekt.SetStatusDependingProject("2024-001", "00", "6704", "6001", Params(), cs))
        Assert.Equal("2", One(cs, "SELECT COUNT(*) FROM Gebaeude WHERE GSTAT='1004' AND ID IN ('G5','G6')"))
        Assert.Equal("", Statistik8.Projekt.SetBauperiode("2024-001", "00", "15.06.2024", Params(), cs))
        ' The year of the given date goes into the build year of the building and of its dwelling.
        Assert.Equal("2024", One(cs, "SELECT GBAUJ FROM Gebaeude WHERE ID='G6'"))
        Assert.Equal("2024", One(cs, "SELECT WBAUJ FROM Wohnung WHERE ID='WG6'"))
    End Sub

    <Fact> Public Sub Statistik8_Export_und_Abschluss()
        Dim cs = StatistikDb()
        NewProjekt(cs, "2024-001", 1250000) : NewProjekt(cs, "2024-002", 480000)
        Statistik8.Gebäude.Add("2024-001", "00", "", "4 - Neubau ohne Abbruch", Params(), "admin", cs)
        For Each f In {"2024-001", "2024-002"}
            ' Substring(7) takes the last digit, so the cases get EP1 and EP2.
            Assert.Equal("", Statistik8.Projekt.SetEPROID(f, "00", "EP" & f.Substring(7), cs))
        Next
        Dim ds = Statistik8.Projekt.GetItemsForExport(False, Params(), cs)
        Assert.Equal(1, ds.Tables.Count)
        Assert.Equal(2, ds.Tables(0).Rows.Count)
        ' The export table has the same columns as the BFS layout from `CreateTableBfs`.
        Assert.Equal(Statistik8.Projekt.CreateTableBfs().Columns.Count, ds.Tables(0).Columns.Count)
        Assert.Equal("", Statistik8.Projekt.UpdateExportDatum("2024-001", "00", True, cs))
        ' The export date is today's date, written to the case's buildings.
        Assert.Equal(Date.Today.ToString("dd.MM.yyyy"), One(cs, "SELECT GDATEXP FROM BauBuilding WHERE GEBID='G5'"))
        Assert.Equal("", Statistik8.Projekt.Close("2024-001", "00", "2024", "A", cs))
        Dim r = Rows(cs, "SELECT VERBUCHT, BSJAHR, KONTROLLE FROM BauPRO WHERE FALLID='2024-001'")
        ' Closure code A gives VERBUCHT 1, the given year and project status 6704.
        Assert.Equal("1|2024|6704", String.Join("|", r.Rows(0).ItemArray.Select(Function(o) o.ToString.Trim)))
        Assert.Equal("2024", One(cs, "SELECT JAHR FROM BauBuilding WHERE GEBID='G5'"))
        ' a closed project is no longer exported
        Assert.Equal("EP2", Statistik8.Projekt.GetItemsForExport(False, Params(), cs).Tables(0).Rows.Cast(Of DataRow).Single()("EPROID").ToString)
        Assert.Equal("", Statistik8.Projekt.Close("2024-002", "00", "2024", "Z", cs))
        ' Closure code Z gives project status 6700.
        Assert.Equal("6700", One(cs, "SELECT KONTROLLE FROM BauPRO WHERE FALLID='2024-002'"))
        Assert.Equal("", Statistik8.Projekt.ResetClose("2024-001", "00", False, cs))
        ' Resetting the closure puts the building year back to 0000.
        Assert.Equal("0000", One(cs, "SELECT JAHR FROM BauBuilding WHERE GEBID='G5'"))
    End Sub

    <Fact> Public Sub Codelisten()
        Assert.Equal("73 - Mehrfamilienhaus (Wohnungen)", Statistik8.Projekt.TypBauwerkToString("6273"))
        Assert.Equal("Projekt abgeschlossen", Statistik8.NameOfProjektStatus("6704"))
        Assert.Equal("", Statistik8.Projekt.TypBauwerkToString("9999"))
        ' The fourth entry of the work-type list, index 3, has key 6007.
        Assert.Equal("6007", Statistik8.Projekt.ArtOfArbeitToList(True)(3).Key)
        Assert.True(Statistik8.Projekt.IsWohnbaute(Statistik8.Projekt.TypBauwerkToString("6273")))
        ' `IsWohnbaute` takes the label, not the code: the label for 6273 is True, while the bare
        ' code is False.
        Assert.False(Statistik8.Projekt.IsWohnbaute("6273"))
        Assert.NotEqual("", Dossier.StatusBezeichnung("E"))
    End Sub
End Class
