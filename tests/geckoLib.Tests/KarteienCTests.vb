' Karteien part C: client settings, staff, buildings, postcodes, parcels,
' products, projects, processes, master lists, streets, tariffs, procedure steps, dwellings.
Imports K = gecko.Lib.Karteien

Public Class KarteienCTests

    Private Const pt As gecko.runtime.DataLayer.ProviderType = gecko.runtime.DataLayer.ProviderType.SqlServer

    ''' <summary>
    ''' Rename and Delete return a string array; joining its first two elements and expecting ""
    ''' requires both message slots to be empty. An array with fewer than two elements throws
    ''' instead of failing the assert.
    ''' </summary>
    Private Shared Sub Ok(r() As String)
        Assert.Equal("", r(0) & r(1))
    End Sub

    ' ---- Mandant: load client settings ------------------------------------------------------
    <Fact>
    Public Sub CurrentParameter_LoadsModulesAndAccountGroups()
        Dim cs = TestDb.NewDb("Mandant", "Stamm")
        ' The BAKO row's FLAG1 '1' drives BakoFachAppUseTables, and the PEKO row's FELD13 '10,11'
        ' becomes PekoObjektDef. Both are checked below.
        TestDb.Exec(cs, "INSERT INTO Mandant (ID, MODUL, FLAG1, FLAG3, LC) VALUES ('SYSTEM','BAKO','1','0','N')")
        TestDb.Exec(cs, "INSERT INTO Mandant (ID, MODUL, FELD12, FELD13, LC) VALUES ('SYSTEM','PEKO','1','10,11','N')")
        ' Stamm TYP 'K' rows are accounts, and their VCODE picks the range they join: K (900) goes
        ' to GLZminus, G (901) to GLZplus, U (910) to Ferien. K and G together form the combined
        ' GLZ range.
        TestDb.Exec(cs, "INSERT INTO Stamm (TYP, ID, BEZ, VCODE, LC) VALUES ('K','900','GLZ Abzug','K','N')")
        TestDb.Exec(cs, "INSERT INTO Stamm (TYP, ID, BEZ, VCODE, LC) VALUES ('K','901','GLZ Gutschrift','G','N')")
        TestDb.Exec(cs, "INSERT INTO Stamm (TYP, ID, BEZ, VCODE, LC) VALUES ('K','910','Ferien','U','N')")

        ' GruppeCd.Alle loads every module group, so the BAKO row, the PEKO row and the account
        ' ranges are all filled by this one constructor.
        Dim p As New K.Mandant.CurrentParameter(K.Mandant.GruppeCd.Alle, cs, True)
        Assert.True(p.BakoFachAppUseTables)
        Assert.Equal("10,11", p.PekoObjektDef)
        ' the K and G accounts fill the GLZ lists (the lists were never created: NullReference)
        Assert.Equal("('900')", p.RappRangeKtoKorrGLZminus)
        Assert.Equal("('901')", p.RappRangeKtoKorrGLZplus)
        Assert.Equal("('901','900')", p.RappRangeKtoKorrGLZ) ' ORDER BY VCODE, ID: G before K
        Assert.Equal("('910')", p.RappRangeKtoFerien)
        ' The ID and BEZ lists run in parallel. The index of "901" in the ID list must equal the
        ' index of its name "GLZ Gutschrift" in the BEZ list.
        Assert.Contains("900", p.RappAlKtoKorrekturGLZ_ID.Cast(Of String))
        Assert.Equal(p.RappAlKtoKorrekturGLZ_ID.IndexOf("901"), p.RappAlKtoKorrekturGLZ_BEZ.IndexOf("GLZ Gutschrift"))
    End Sub

    <Fact>
    Public Sub CurrentParameter_OldTableWithoutFeld13_KeepsDefaults()
        Dim cs = TestDb.NewDb("Mandant")
        ' Dropping FELD13 gives a Mandant table without that column, and DbFieldDelete returns
        ' True when the column is gone. Loading must then keep the built-in PEKO defaults rather
        ' than fail on the missing field.
        Assert.True(gecko.Lib.Data.Db.DbFieldDelete("Mandant", "FELD13", cs))
        TestDb.Exec(cs, "INSERT INTO Mandant (ID, MODUL, FELD12, LC) VALUES ('SYSTEM','PEKO','1','N')")
        ' Only the PEKO group is loaded. Its object definition and excluded ownership types fall
        ' back to "10,11,13,15,16" and "81,82,83" because FELD13 cannot be read.
        Dim p As New K.Mandant.CurrentParameter(K.Mandant.GruppeCd.PEKO, cs, False)
        Assert.Equal("10,11,13,15,16", p.PekoObjektDef)
        Assert.Equal("81,82,83", p.PekoExcludeEigentumsArt)
    End Sub

    ' ---- Mandant: save settings, read single values ------------------------------------------
    <Fact>
    Public Sub Mandant_SaveAndSingleValues()
        Dim cs = TestDb.NewDb("Mandant")
        ' ALLE FELD0 '8' and FELD1 '9.1' are the two database version values read at 63-64. ANBU
        ' FELD0 holds the last booking year. RAPP FLAG6 '1' makes RappKorePflichtig True.
        TestDb.Exec(cs, "INSERT INTO Mandant (ID, MODUL, FELD0, FELD1, LC) VALUES ('SYSTEM','ALLE','8','9.1','N')")
        TestDb.Exec(cs, "INSERT INTO Mandant (ID, MODUL, FELD0, LC) VALUES ('SYSTEM','ANBU','2020','N')")
        TestDb.Exec(cs, "INSERT INTO Mandant (ID, MODUL, FAKTOR2, FLAG6, LC) VALUES ('SYSTEM','RAPP',8.4,'1','N')")

        Dim p As New K.Mandant.CurrentParameter(K.Mandant.GruppeCd.Alle, cs, False)
        p.FirmaName = "Gemeinde Muster"
        p.FirmaKanton = "LU"
        p.FirmaAccountID = "ACC1"
        ' No ADRESSE row exists yet, so Save must create it. The next line proves that FirmaName
        ' lands in FELD10 of the SYSTEM/ADRESSE row.
        Assert.Equal("", p.Save("ADRESSE", "u", cs))
        Assert.Equal("Gemeinde Muster", TestDb.One(cs, "SELECT FELD10 FROM Mandant WHERE ID='SYSTEM' AND MODUL='ADRESSE'"))
        ' single-value reads go to the database each time
        Assert.Equal("LU", K.Mandant.FirmaKanton(cs))
        ' AccountID reads the value just written by Save above, not the value held by p.
        Assert.Equal("ACC1", K.Mandant.AccountID(cs))
        ' The Boolean picks the field: True returns FELD1 "9.1", False returns FELD0 "8" of the
        ' ALLE row.
        Assert.Equal("9.1", K.Mandant.CurrentDbVersion(True, cs))
        Assert.Equal("8", K.Mandant.CurrentDbVersion(False, cs))
        Assert.True(K.Mandant.RappKorePflichtig(cs))
        ' reversal stores the previous year; a non-year is refused without writing
        Assert.Equal("", K.Mandant.SaveAnbuLastBuchjahr("2025", True, cs))
        Assert.Equal("2024", TestDb.One(cs, "SELECT FELD0 FROM Mandant WHERE MODUL='ANBU'"))
        Assert.Equal("", K.Mandant.SaveAnbuLastBuchjahr("20x5", False, cs))
        Assert.Equal("2024", TestDb.One(cs, "SELECT FELD0 FROM Mandant WHERE MODUL='ANBU'"))
        ' A short date "5.3.2025" is stored and read back in the padded dd.MM.yyyy form
        ' "05.03.2025".
        Assert.Equal("", K.Mandant.SaveBuchDatumGesperrtBis("5.3.2025", cs))
        Assert.Equal("05.03.2025", K.Mandant.BuchDatumGesperrtBis(cs))
    End Sub

    <Fact>
    Public Sub Mandant_SaveReload_BakoAndPortalRoundTrip()
        Dim cs = TestDb.NewDb("Mandant")
        ' FAKTOR3 30 and FAKTOR4 365 are the two parts that make up BakoTageVerfallBewilligung (30
        ' + 365 = 395).
        TestDb.Exec(cs, "INSERT INTO Mandant (ID, MODUL, FAKTOR3, FAKTOR4, LC) VALUES ('SYSTEM','BAKO',30,365,'N')")
        TestDb.Exec(cs, "INSERT INTO Mandant (ID, MODUL, LC) VALUES ('SYSTEM','PORTAL','N')")
        ' BAKO: the permit expiry (30 + 365 days) stays 395 over load, save, load
        Dim p As New K.Mandant.CurrentParameter(K.Mandant.GruppeCd.BAKO, cs, False)
        Assert.Equal(395.0F, p.BakoTageVerfallBewilligung)
        ' Saving and reloading must give 395 again. Save therefore has to keep the two parts so
        ' that the next load sums to 395, not to a larger value.
        Assert.Equal("", p.Save("BAKO", "u", cs))
        p = New K.Mandant.CurrentParameter(K.Mandant.GruppeCd.BAKO, cs, False)
        Assert.Equal(395.0F, p.BakoTageVerfallBewilligung)
        ' PORTAL: unset block, check-in and end times save as 00:00; the end hour survives reload and a second save
        p.WebAppointmentBlockzeitVon = Nothing : p.WebAppointmentBlockzeitBis = Nothing
        p.WebAppointmentCheckIn = Nothing : p.WebAppointmentCheckOut = Nothing
        p.WebAppointmentHourFrom = "8" : p.WebAppointmentHourTo = Nothing
        Assert.Equal("", p.Save("PORTAL", "u", cs))
        ' FELD2 holds a from-to pair joined by "-". With both ends Nothing, each side is written
        ' as "00:00".
        Assert.Equal("00:00-00:00", TestDb.One(cs, "SELECT FELD2 FROM Mandant WHERE MODUL='PORTAL'"))
        ' This save puts 17 into the stored end hour. Clearing WebAppointmentHourTo afterwards
        ' only changes the old object, which is discarded without saving.
        p.WebAppointmentHourTo = "17"
        Assert.Equal("", p.Save("PORTAL", "u", cs))
        p.WebAppointmentHourTo = Nothing
        p = New K.Mandant.CurrentParameter(K.Mandant.GruppeCd.PORTAL, cs, False)
        ' The reload gets the end hour as "17:00" from the database, so an hour saved as "17" is
        ' read back in hh:mm form.
        Assert.Equal("17:00", p.WebAppointmentHourTo)
        Assert.Equal("", p.Save("PORTAL", "u", cs))
        ' FELD6 joins the from and to hours. "8", set before the first PORTAL save, is stored as
        ' "08:00" next to the reloaded "17:00".
        Assert.Equal("08:00-17:00", TestDb.One(cs, "SELECT FELD6 FROM Mandant WHERE MODUL='PORTAL'"))
    End Sub

    ' ---- Mitarbeiter: employee card --------------------------------------------------------
    Private Shared Function NewMa(id As String, bez As String, login As String) As K.Mitarbeiter.Item
        Dim m As New K.Mitarbeiter.Item
        m.ID = id : m.Bezeichnung = bez : m.UserLogin = login
        Return m
    End Function

    <Fact>
    Public Sub Mitarbeiter_SaveFindRenameDelete()
        ' Stamm holds the employee card. The year, month and week tables and Stunden are the
        ' tables that Rename and Delete below must update or check.
        Dim cs = TestDb.NewDb("Stamm", "StammJahr", "StammMonat", "StammWoche", "Stunden")
        Assert.Equal("", NewMa("MM", "Muster", "mmuster").Save("u", cs))
        Assert.Equal("", NewMa("MB", "", "").Save("u", cs))
        Assert.Equal("MM", K.Mitarbeiter.MitarbeiterID("mmuster", False, cs))
        Assert.Equal("MB", K.Mitarbeiter.Bezeichnung("MB", cs))
        ' The login check ignores case, because "MMuster" matches the stored "mmuster". It returns
        ' "" when the login belongs to the employee being checked (MM) and an "already taken"
        ' message when it is checked for MB.
        Assert.Equal("", K.Mitarbeiter.LoginIsExisting("MM", "MMuster", "", cs))
        Assert.Contains("bereits vergeben", K.Mitarbeiter.LoginIsExisting("MB", "MMuster", "", cs))

        Dim items As New K.Mitarbeiter.Items
        ' An empty filter and sort return both cards. The default order puts MB at index 0 and MM
        ' at index 1.
        items.Read("", "", cs)
        Assert.Equal(2, items.List.Count)
        Assert.Equal("mmuster", items.List(1).UserLogin)

        ' renaming onto an existing ID is refused
        Assert.Contains("besteht bereits", K.Mitarbeiter.Rename("MM", "MB", cs)(0))
        TestDb.Exec(cs, "INSERT INTO StammJahr (TYP, ID, JAHR, LC) VALUES ('M','MB','2025','N')")
        Ok(K.Mitarbeiter.Rename("MX", "MB", cs))
        Assert.True(K.Mitarbeiter.IsExisting("MX", cs))
        Assert.Equal("MX", TestDb.One(cs, "SELECT ID FROM StammJahr WHERE JAHR='2025'"))

        ' an employee with bookings can't be deleted
        TestDb.Exec(cs, "INSERT INTO Stunden (RESSOURCE, LC) VALUES ('MM','N')")
        Assert.Contains("Referenzen", K.Mitarbeiter.Delete("MM", cs)(0))
        Ok(K.Mitarbeiter.Delete("MX", cs))
        Assert.False(K.Mitarbeiter.IsExisting("MX", cs))
        ' Deleting MX also removes its StammJahr row, so the count drops to 0.
        Assert.Equal("0", TestDb.One(cs, "SELECT COUNT(*) FROM StammJahr"))
    End Sub

    <Fact>
    Public Sub Mitarbeiter_ExitDateSetsInactive()
        Dim cs = TestDb.NewDb("Stamm", "StdZugriff")
        Dim m = NewMa("MA", "Alt", "")
        Assert.Equal("", m.Save("u", cs))
        TestDb.Ins(cs, "StdZugriff", "ID, RESSOURCE", "'MB','MA'")
        m.Austritt = "31.1.2020"
        ' Setting an exit date on an already saved employee sets STATUS to '1'. The date
        ' "31.1.2020" is read back padded as "31.01.2020".
        Assert.Equal("", m.Save("u", cs))
        Assert.Equal("1", TestDb.One(cs, "SELECT STATUS FROM Stamm WHERE ID='MA'"))
        Assert.Equal("31.01.2020", K.Mitarbeiter.AustrittPer("MA", cs))
        Assert.True(K.Mitarbeiter.IstInaktiv("MA", cs))
        ' an existing employee who leaves loses the access rows on him
        Assert.Equal("0", TestDb.One(cs, "SELECT COUNT(*) FROM StdZugriff"))
        ' an exit date that is not a date is stored as it is
        m.Austritt = "offen"
        ' A non-date exit text is saved without error and sets STATUS back to '0', so MA no longer
        ' counts as inactive.
        Assert.Equal("", m.Save("u", cs))
        Assert.Equal("0", TestDb.One(cs, "SELECT STATUS FROM Stamm WHERE ID='MA'"))
        Assert.Equal("ID Mitarbeiter nicht definiert.", NewMa("", "x", "").Save("u", cs))
    End Sub

    ' ---- Mitarbeiter: yearly, monthly, weekly data; daily target ------------------------------
    <Fact>
    Public Sub Mitarbeiter_TagesSoll_FromWeekMonthYearPlan()
        Dim cs = TestDb.NewDb("Mandant", "Stamm", "StammJahr", "StammMonat", "StammWoche", "SollStd")
        Assert.Equal("", NewMa("MM", "Muster", "").Save("u", cs))
        Assert.Equal("", NewMa("MB", "Beispiel", "").Save("u", cs))
        Dim j As New K.Mitarbeiter.Jahresdaten.Item
        ' Pensum 80 means the plan hours are scaled by 0.8. Stundenplan P1 links the year row to
        ' the SollStd plan inserted next.
        j.MitarbeiterID = "MM" : j.Buchungsjahr = "2025" : j.Pensum = 80 : j.Stundenplan = "P1"
        Assert.Equal("", j.Save("u", cs))
        ' Plan P1 for 2025 gives Monday (TAG1) 8.5 hours, Tuesday (TAG2) 8 hours, and a March
        ' month target (MONAT03) of 170.
        TestDb.Exec(cs, "INSERT INTO SollStd (ID, JAHR, TAG1, TAG2, MONAT03, LC) VALUES ('P1','2025',8.5,8,170,'N')")
        TestDb.Exec(cs, "INSERT INTO Mandant (ID, MODUL, FAKTOR2, LC) VALUES ('SYSTEM','RAPP',8.4,'N')")

        ' 03.03.2025 is a Monday: plan TAG1 8.5 x 80 %
        Assert.Equal(6.8!, K.Mitarbeiter.TagesSoll("MM", "03.03.2025", cs), 3)
        ' a month row wins over the year
        TestDb.Exec(cs, "INSERT INTO StammMonat (TYP, ID, JAHR, MONAT, STDSOLL, PENSUM, LC) VALUES ('M','MM','2025','03',7,100,'N')")
        ' The month row gives STDSOLL 7 at PENSUM 100, so the daily target is 7 and no longer 6.8
        ' from the year plan.
        Assert.Equal(7.0!, K.Mitarbeiter.TagesSoll("MM", "03.03.2025", cs), 3)
        Assert.Equal(7.0!, K.Mitarbeiter.Monatsdaten.GetData("MM", "2025", "03", cs).Tagessoll, 3)
        ' a week row wins over all
        Assert.Equal("", K.Mitarbeiter.Wochendaten.Save("MM", "2025", "00", {9, 9, 9, 9, 5, 0, 0}, "u", cs))
        Assert.Equal(9.0!, K.Mitarbeiter.TagesSoll("MM", "03.03.2025", cs), 3)
        ' 07.03.2025 is the Friday of that week, so the fifth value, 5, applies.
        Assert.Equal(5.0!, K.Mitarbeiter.TagesSoll("MM", "07.03.2025", cs), 3)
        ' without any row: the client's normal working time (Mandant RAPP FAKTOR2)
        Assert.Equal(8.4!, K.Mitarbeiter.TagesSoll("MB", "03.03.2025", cs), 3)
        ' month target of the plan (Stundenplan.Monatssoll)
        Assert.Equal(170.0, K.Stundenplan.Monatssoll("MM", "2025", 3, cs), 3)
        Assert.Equal(0.0, K.Stundenplan.Monatssoll("MB", "2025", 3, cs), 3)
    End Sub

    <Fact>
    Public Sub Mitarbeiter_JahresdatenVortragen()
        Dim cs = TestDb.NewDb("Stamm", "StammJahr")
        Assert.Equal("", NewMa("MM", "Muster", "").Save("u", cs))
        ' MO gets an exit date in 2020, so the carry-forward to 2025 must skip MO even though MO
        ' has a 2024 row.
        Dim old = NewMa("MO", "Ausgetreten", "")
        old.Austritt = "31.12.2020"
        Assert.Equal("", old.Save("u", cs))
        For Each id In {"MM", "MO"}
            Dim j As New K.Mitarbeiter.Jahresdaten.Item
            j.MitarbeiterID = id : j.Buchungsjahr = "2024" : j.Pensum = 50 : j.MaxGleitzeit = 40
            Assert.Equal("", j.Save("u", cs))
        Next
        ' The target year is checked before any copying. "20x5" returns the message "Nach Jahr:
        ' Keine Jahreszahl".
        Assert.Equal("Nach Jahr: Keine Jahreszahl", K.Mitarbeiter.JahresdatenVortragen("2024", "20x5", "u", cs))
        Assert.Equal("", K.Mitarbeiter.JahresdatenVortragen("2024", "2025", "u", cs))
        Dim items As New K.Mitarbeiter.Jahresdaten.Items
        ' Only MM's 2024 row is copied into 2025, and its Pensum of 50 comes along. Pensum() then
        ' reads that copied value.
        items.Read("StammJahr.JAHR='2025'", "", cs)
        Assert.Equal(1, items.List.Count)
        Assert.Equal("MM", items.List(0).MitarbeiterID)
        Assert.Equal(50.0!, items.List(0).Pensum)
        Assert.Equal(50.0!, K.Mitarbeiter.Pensum("MM", "2025", "", cs))
    End Sub

    ' ---- Mitarbeiter: auto-create an employee for a login --------------------------------------
    <Fact>
    Public Sub CreateAutoMitarbeiter()
        Dim cs = TestDb.NewDb("Stamm", "Bereich", "Zugriff", "Portal_Users")
        TestDb.Exec(cs, "INSERT INTO Portal_Users (ID, BEZ, EMAIL, LC) VALUES ('U1','jdoe','jdoe@x.ch','N')")
        TestDb.Exec(cs, "INSERT INTO Portal_Users (ID, BEZ, EMAIL, LC) VALUES ('U2','asmith','as@x.ch','N')")
        TestDb.Exec(cs, "INSERT INTO Bereich (MODUL, ID, KONTO3, LC) VALUES ('RAPP','ADM','-','N')")
        Assert.Equal("", K.Mitarbeiter.CreateAutoMitarbeiter("RAPP", "jdoe", cs))
        ' Creating a second employee must not duplicate the shared setup. The X-STUNDENLEISTUNGEN
        ' area and account 999.xx each exist once, while each user gets their own rRapport access
        ' row (2 in total).
        Assert.Equal("", K.Mitarbeiter.CreateAutoMitarbeiter("RAPP", "asmith", cs))
        ' The employee ID is the login itself ("jdoe", "asmith").
        Assert.Equal("jdoe", K.Mitarbeiter.MitarbeiterID("jdoe", False, cs))
        Assert.Equal("asmith", K.Mitarbeiter.MitarbeiterID("asmith", False, cs))
        Assert.Equal("1", TestDb.One(cs, "SELECT COUNT(*) FROM Bereich WHERE ID='X-STUNDENLEISTUNGEN'"))
        Assert.Equal("1", TestDb.One(cs, "SELECT COUNT(*) FROM Stamm WHERE TYP='K' AND ID='999.xx'"))
        Assert.Equal("999.xx", TestDb.One(cs, "SELECT KONTO3 FROM Bereich WHERE ID='ADM'"))
        Assert.Equal("2", TestDb.One(cs, "SELECT COUNT(*) FROM Zugriff WHERE FUNKTION='rRapport'"))
        Assert.Equal("0", TestDb.One(cs, "SELECT COUNT(*) FROM Stunden")) ' created on the way
        ' a login without a user account is refused
        Assert.Contains("konnte nicht ermittelt werden", K.Mitarbeiter.CreateAutoMitarbeiter("RAPP", "nobody", cs))
        Assert.False(K.Mitarbeiter.IsExisting("nobody", cs))
    End Sub

    ' ---- Objekt: building valuation and fee units -------------------------------------------
    <Fact>
    Public Sub Objekt_ReadAndSaveSchatzung()
        Dim cs = TestDb.NewDb("GebDetail")
        TestDb.Exec(cs, "INSERT INTO GebDetail (GEBID, GVZ_SCHATZUNG, GEBR_WASSER, LC) VALUES ('G1', 450000, 3, 'N')")
        TestDb.Exec(cs, "INSERT INTO GebDetail (GEBID, GVZ_SCHATZUNG, GEBR_WASSER, LC) VALUES ('G2', 800000, 5, 'N')")
        Dim items As New K.Objekt.Items
        ' The filter string is used as a WHERE condition on GebDetail, so only G1 is read.
        items.Read("GEBID='G1'", "", cs)
        Assert.Equal(1, items.List.Count)
        Dim o = items.List(0)
        Assert.Equal(450000L, o.GVZ_Schätzwert)
        Assert.Equal(3, o.GebührEinheitenWasser)
        o.GVZ_Schätzwert = 500000
        o.GVZ_Datum = "01.04.2025"
        ' SaveSchatzung writes value and date only to G1's row. G2 keeps 800000, as the check at
        ' 247 shows.
        Assert.Equal("", o.SaveSchatzung("u", cs))
        Assert.Equal("500000", TestDb.One(cs, "SELECT GVZ_SCHATZUNG FROM GebDetail WHERE GEBID='G1'"))
        Assert.Equal("01.04.2025", TestDb.One(cs, "SELECT GVZ_DATUM FROM GebDetail WHERE GEBID='G1'"))
        Assert.Equal("800000", TestDb.One(cs, "SELECT GVZ_SCHATZUNG FROM GebDetail WHERE GEBID='G2'"))
        ' A new Item has no building ID, and SaveSchatzung refuses it with the message checked
        ' here.
        Assert.Equal("ID Gebäude nicht definiert.", New K.Objekt.Item().SaveSchatzung("u", cs))
    End Sub

    ' ---- PLZ: postcode register --------------------------------------------------------------
    <Fact>
    Public Sub PLZ_SaveLookupDelete()
        Dim cs = TestDb.NewDb("v_plz")
        Dim bern As New K.PLZ.Item With {.PLZ = "3000", .OrtsName = "Bern", .Kanton = "BE", .PlzIdBfs = "351"}
        Dim luzern As New K.PLZ.Item With {.PLZ = "6000", .OrtsName = "Luzern", .Kanton = "LU", .PlzIdBfs = "1061"}
        Assert.Equal("", bern.Save("u", cs))
        Assert.Equal("", luzern.Save("u", cs))
        Assert.Equal("PLZ nicht definiert.", New K.PLZ.Item().Save("u", cs))
        ' With the second argument "0" the postcode alone finds Bern's BFS ID "351".
        Assert.Equal("351", K.PLZ.PlzIdBfs("3000", "0", cs))
        ' The optional place-name filter "luz" matches "Luzern" regardless of case. The same
        ' postcode with the name "Bern" finds nothing and returns "".
        Assert.Equal("1061", K.PLZ.PlzIdBfs("6000", "", cs, "luz"))
        Assert.Equal("", K.PLZ.PlzIdBfs("6000", "", cs, "Bern"))
        Assert.Equal("Luzern", K.PLZ.Ortsname("6000", "0", cs))
        ' IsUnique is False when the postcode is already stored and True for an unused one such as
        ' 4000. After Delete, 6000 counts as unused again.
        Assert.False(K.PLZ.IsUnique("3000", "0", cs))
        Assert.True(K.PLZ.IsUnique("4000", "0", cs))
        Ok(K.PLZ.Delete("6000", "0", cs))
        Assert.True(K.PLZ.IsUnique("6000", "0", cs))
    End Sub

    <Fact>
    Public Sub PLZ_DeleteRefusedWhenDossierUsesIt()
        Dim cs = TestDb.NewDb("v_plz", "sh_Personen")
        Assert.Equal("", New K.PLZ.Item With {.PLZ = "3000", .OrtsName = "Bern", .PlzIdBfs = "351"}.Save("u", cs))
        ' The dossier refers to the BFS ID 351, not to postcode 3000, yet Delete("3000") still
        ' finds it as a reference and keeps the row.
        TestDb.Ins(cs, "sh_Personen", "ID, ADRESSID, UST_PLZ_ID", "'D1', 'A1', '351'")
        Dim r = K.PLZ.Delete("3000", "0", cs)
        Assert.Contains("Referenzen", r(0))
        Assert.False(K.PLZ.IsUnique("3000", "0", cs))
    End Sub

    ' ---- Parzelle: parcel card ------------------------------------------------------------------
    <Fact>
    Public Sub Parzelle_SaveReadRenameDelete()
        Dim cs = TestDb.NewDb("Parzelle", "Besitzer", "PenParz", "ParzMutation", "MyInternCode")
        Dim p1 As New K.Parzelle.Item With {.ID = "123", .Strasse = "Dorfstr", .HausNr = "1", .Fläche = "500", .Ortsteil = "Nord"}
        Dim p2 As New K.Parzelle.Item With {.ID = "124", .Strasse = "Bachweg"}
        Assert.Equal("", p1.Save(K.Parzelle.Item.FremdsystemID.Nest, "u", cs))
        Assert.Equal("", p2.Save(K.Parzelle.Item.FremdsystemID.Nest, "u", cs))
        p1.Strasse = "Dorfstrasse"
        ' Saving p1 again updates its row, so the table still holds two parcels.
        Assert.Equal("", p1.Save(K.Parzelle.Item.FremdsystemID.Nest, "u", cs)) ' upsert
        Assert.Equal("2", TestDb.One(cs, "SELECT COUNT(*) FROM Parzelle"))
        Assert.True(K.Parzelle.IsExisting("123", cs))
        Assert.False(K.Parzelle.IsExisting("999", cs))
        ' A non-numeric Grundbuch number is refused before anything is saved.
        Assert.Contains("Grundbuch-Nr. nicht numerisch", New K.Parzelle.Item With {.ID = "125", .GrundbuchNr = "x"}.Save(K.Parzelle.Item.FremdsystemID.Nest, "u", cs))

        Dim items As New K.Parzelle.Items
        ' Read ordered by ID returns parcel 123 first. KatasterNr comes back as the Long 123 for
        ' ID "123".
        items.Read("", False, "ID", cs)
        Assert.Equal(2, items.List.Count)
        Assert.Equal("Dorfstrasse", items.List(0).Strasse)
        Assert.Equal(123L, items.List(0).KatasterNr)
        ' The STANDORT column and a GRDBUCHNR code row are set up before the Read variant with
        ' True, which runs on the extended parcel data.
        Assert.True(gecko.Lib.Data.Db.DbFieldAdd("Parzelle", "STANDORT", "Text", 20, cs)) ' added by Data.Update
        TestDb.Exec(cs, "INSERT INTO MyInternCode (GRUPPE, ID, BEZ, LC) VALUES ('GRDBUCHNR','0','Hauptbuch','N')")
        Dim web As New K.Parzelle.Items
        web.Read("Parzelle.ID='124'", True, "", cs)
        Assert.Equal("Bachweg", web.List(0).Strasse)

        TestDb.Exec(cs, "INSERT INTO Besitzer (ID, LC) VALUES ('124','N')")
        TestDb.Exec(cs, "INSERT INTO PenParz (ID, LC) VALUES ('124','N')")
        ' This Rename takes (old ID, new ID), the reverse of Mitarbeiter.Rename. Moving 124 onto
        ' the existing 123 is refused.
        Assert.Contains("bereits vorhanden", K.Parzelle.Rename("124", "123", "", "", cs))
        ' Renaming 124 to 125 carries the Besitzer and PenParz rows along and sets the parcel's
        ' PARZNR to 125.
        Assert.Equal("", K.Parzelle.Rename("124", "125", "", "", cs))
        Assert.Equal("125", TestDb.One(cs, "SELECT ID FROM Besitzer"))
        Assert.Equal("125", TestDb.One(cs, "SELECT ID FROM PenParz"))
        Assert.Equal("125", TestDb.One(cs, "SELECT PARZNR FROM Parzelle WHERE ID='125'"))
        ' referenced parcels stay; free ones go
        Assert.Contains("Referenzen", K.Parzelle.Delete("125", cs)(0))
        Ok(K.Parzelle.Delete("123", cs))
        Assert.False(K.Parzelle.IsExisting("123", cs))
    End Sub

    ' ---- Parzelle: IDs, mutation history, neighbours ---------------------------------------
    <Fact>
    Public Sub Parzelle_ConfigID_ConcatSplit()
        Dim p As New K.Mandant.CurrentParameter()
        p.BakoParzelleIdExtend = False
        p.BakoParzelleIdSeparator = "-"
        p.BakoParzelleIdNachGbNr = False
        p.BakoBfsNr = ""
        ' Concat(parcel number, Grundbuch number) joins with the separator. A Grundbuch number of
        ' "0" is left out: "123","5" gives "123-5", and "123","0" gives "123".
        Assert.Equal("123-5", New K.Parzelle.ConfigID().Concat("123", "5", p).ParzelleID)
        Assert.Equal("123", New K.Parzelle.ConfigID().Concat("123", "0", p).ParzelleID)
        p.BakoParzelleIdNachGbNr = True
        ' With BakoParzelleIdNachGbNr the Grundbuch number comes first: "5-123".
        Assert.Equal("5-123", New K.Parzelle.ConfigID().Concat("123", "5", p).ParzelleID)
        p.BakoParzelleIdExtend = True
        ' Split reverses the extended form. "5-123" gives ParzelleNr 123 and ParzelleKreisNr 5,
        ' while "5-x" sets HasError because the number part is not numeric.
        Dim parts = New K.Parzelle.ConfigID().Split("5-123", p)
        Assert.False(parts.HasError)
        Assert.Equal(123L, parts.ParzelleNr)
        Assert.Equal(5, parts.ParzelleKreisNr)
        Assert.True(New K.Parzelle.ConfigID().Split("5-x", p).HasError)
        ' In extended mode a Grundbuch number of "0" is not accepted, so Concat sets HasError
        ' instead of returning "123".
        Dim c = New K.Parzelle.ConfigID().Concat("123", "0", p)
        Assert.True(c.HasError) ' extended IDs need a Grundbuch-Nr.
        p.BakoParzelleIdExtend = False
        p.BakoParzelleIdSeparator = ""
        p.BakoParzelleIdNachGbNr = False
    End Sub

    <Fact>
    Public Sub Parzelle_HistoryAndNeighbours()
        Dim cs = TestDb.NewDb("Parzelle", "ParzMutation", "Anstoss")
        For Each id In {"123", "130", "131"}
            Assert.Equal("", New K.Parzelle.Item With {.ID = id, .Strasse = "Weg " & id}.Save(K.Parzelle.Item.FremdsystemID.Nest, "u", cs))
        Next
        ' The second argument is the new parcel ID; leaving it empty returns "ID NEU nicht
        ' definiert". Both mutations are recorded against 123, so GetItems("123") returns two
        ' entries.
        Assert.Equal("", K.Parzelle.History.AddMutation("130", "123", "u", cs))
        Assert.Equal("", K.Parzelle.History.AddMutation("131", "123", "u", cs, True))
        Assert.Equal("ID NEU nicht definiert", K.Parzelle.History.AddMutation("131", "", "u", cs))
        Dim h = K.Parzelle.History.GetItems("123", cs)
        Assert.Equal(2, h.Count)
        ' Delete removes only the pair 130/123, which leaves one history entry for 123.
        Assert.Equal("", K.Parzelle.History.Delete("130", "123", "u", cs))
        Assert.Equal(1, K.Parzelle.History.GetItems("123", cs).Count)

        ' Anstoss rows link 123 to its neighbours 130 and 131 on the same plan, and
        ' GetItems("123") returns both.
        TestDb.Exec(cs, "INSERT INTO Anstoss (ID, ID2, ANSTOSSPLAN, LC) VALUES ('123','130','Basisplan','N')")
        TestDb.Exec(cs, "INSERT INTO Anstoss (ID, ID2, ANSTOSSPLAN, LC) VALUES ('123','131','Basisplan','N')")
        Assert.Equal(2, K.Parzelle.Anstösser.GetItems("123", cs).Count)
    End Sub

    ' ---- Produkt (Stamm TYP C per Bereich) ----------------------------------------------------
    <Fact>
    Public Sub Produkt_SaveRenameDelete()
        Dim cs = TestDb.NewDb("Stamm", "PenKopf")
        ' A product is keyed by ID and Bereich together. Without a Bereich, Save refuses with
        ' "BEREICH nicht definiert".
        Assert.Equal("", New K.Produkt With {.ID = "P1", .Bereich = "B", .Bezeichnung = "Neubau"}.Save("u", cs))
        Assert.Equal("", New K.Produkt With {.ID = "P2", .Bereich = "B", .codeBfsArbeit = "6011"}.Save("u", cs))
        Assert.Equal("BEREICH nicht definiert", New K.Produkt With {.ID = "P4"}.Save("u", cs))
        Assert.True(K.Produkt.IsExisting("P1", "B", cs))
        ' P1 exists only under Bereich B, so checking it under C returns False.
        Assert.False(K.Produkt.IsExisting("P1", "C", cs))
        Assert.Equal("Neubau", K.Produkt.Name("P1", "B", cs))
        ' GetID looks a product up by its BFS work code within the Bereich: "6011" finds P2.
        Assert.Equal("P2", K.Produkt.GetID("6011", "B", cs))

        TestDb.Exec(cs, "INSERT INTO PenKopf (ID, BEREICH, PRODUKT, LC) VALUES ('D1','B','P2','N')")
        ' Rename takes (old, new, Bereich). Renaming P2 onto the existing P1 is refused.
        Assert.Contains("besteht bereits", K.Produkt.Rename("P2", "P1", "B", cs)(0))
        ' Renaming P2 to P3 also rewrites PenKopf.PRODUKT for dossier D1, so the reference follows
        ' the product.
        Ok(K.Produkt.Rename("P2", "P3", "B", cs))
        Assert.Equal("P3", TestDb.One(cs, "SELECT PRODUKT FROM PenKopf WHERE ID='D1'"))
        Assert.True(K.Produkt.IsExisting("P3", "B", cs))
        ' P3 is still referenced by D1 in PenKopf, so Delete refuses it, while P1 is free and
        ' goes.
        Assert.Contains("Referenzen", K.Produkt.Delete("P3", "B", cs)(0))
        Ok(K.Produkt.Delete("P1", "B", cs))
        Assert.False(K.Produkt.IsExisting("P1", "B", cs))
    End Sub

    ' ---- Projekt: project card and hourly rates -----------------------------------------------
    <Fact>
    Public Sub Projekt_CopyRenameCosts()
        Dim cs = TestDb.NewDb("Stamm", "Stunden", "Faktura")
        ' The ProjSatz table is built from its schema column list for the SQL Server provider,
        ' apart from the tables NewDb creates.
        Assert.Equal("", gecko.runtime.DataLayer.DbTableCreate("ProjSatz", gecko.runtime.DataLayerSchema.DbTableGetColumnList("ProjSatz", pt), cs, pt))
        Dim p As New K.Projekt.Item
        p.ID = "P1" : p.Bezeichnung = "Schulhaus" : p.Gruppe = "VX" : p.Budget = 10000
        Assert.Equal("", p.Save("u", cs))
        ' VCODE is stored as the first letter of Gruppe "VX", which is "V". A new project starts
        ' with status "1".
        Assert.Equal("V", TestDb.One(cs, "SELECT VCODE FROM Stamm WHERE ID='P1'"))
        Assert.Equal("1", K.Projekt.StatusAktuell("P1", cs))
        ' Copy(source, target) copies the card, including its Bezeichnung. Copying onto an
        ' existing target is refused.
        Ok(K.Projekt.Copy("P1", "P2", "u", cs))
        Assert.Equal("Schulhaus", K.Projekt.Bezeichnung("P2", cs))
        Assert.Contains("bereits vorhanden", K.Projekt.Copy("P1", "P2", "u", cs)(0))

        TestDb.Exec(cs, "INSERT INTO Stamm (TYP, BEREICH, ID, VCODE, LC) VALUES ('K','ADM','L1','V','N')")
        ' Hours on P2: 2.5 × 120 = 300, booked on account L1 with VCODE V. The Faktura row adds
        ' 200.
        TestDb.Exec(cs, "INSERT INTO Stunden (PROJEKT, BEREICH, KONTO, MENGE, ANSATZ, VERBUCHT, LC) VALUES ('P2','ADM','L1', 2.5, 120, 'N', 'N')")
        TestDb.Exec(cs, "INSERT INTO Faktura (PROJEKT, BETRAG, VCODE, VERBUCHT, LC) VALUES ('P2', 200, 'V', 'N', 'N')")
        ' Renaming P2 to P3 moves the Faktura row along with the card, so the costs below are
        ' found under P3.
        Ok(K.Projekt.Rename("P2", "P3", cs))
        Assert.True(K.Projekt.IsExisting("P3", cs))
        Assert.Equal("P3", TestDb.One(cs, "SELECT PROJEKT FROM Faktura"))
        Dim kosten = K.Projekt.GetKostenIST(cs)
        Dim sum = kosten.Rows.Cast(Of DataRow).Where(Function(r) r("PROJEKT").ToString = "P3").Sum(Function(r) Convert.ToDouble(r("KOSTEN")))
        ' Actual costs for P3 add up to 300 from hours plus 200 from Faktura = 500. OffeneArbeiten
        ' reaches the same 500 for these unbooked rows.
        Assert.Equal(500.0, sum, 3)
        Assert.Equal(500.0, K.Projekt.OffeneArbeiten("P3", cs), 3)

        Dim r1 As New K.Projekt.Ressourcen.Item With {.ProjektID = "P1", .RessourceID = "MM", .StdSatz = "120"}
        Assert.Equal("", r1.Save("u", cs))
        ' A rate row needs a resource ID, so only a project is not enough.
        Assert.Equal("RESSOURCE nicht definiert.", New K.Projekt.Ressourcen.Item With {.ProjektID = "P1"}.Save("u", cs))
        Assert.Equal(120.0!, K.Projekt.Ressourcen.Stundenansatz("P1", "MM", cs))
        Assert.Equal("", K.Projekt.Ressourcen.Delete("P1", "MM", cs))
        ' After Delete, Stundenansatz returns 0 when no rate row is found.
        Assert.Equal(0.0!, K.Projekt.Ressourcen.Stundenansatz("P1", "MM", cs))
    End Sub

    ' ---- Prozess: QMS process card with document -------------------------------------------
    <Fact>
    Public Sub Prozess_SaveWithDocument()
        Dim cs = TestDb.NewDb("Prozess", "Portal_Handbuch", "KPunkt")
        Dim file = Path.Combine(Path.GetTempPath(), "kc12_" & Guid.NewGuid().ToString("N") & ".pdf")
        Dim bytes As Byte() = {37, 80, 68, 70, 0, 1, 2, 255}
        System.IO.File.WriteAllBytes(file, bytes)
        Dim a As New K.Prozess.Item
        a.ID = "QM1" : a.Bezeichnung = "Baugesuch"
        ' The file's bytes are stored in Prozess.CONTENT. The check at 437 reads them back byte
        ' for byte. An empty path stores a card without a document.
        Assert.Equal("", a.Save(file, "u", "", cs))
        Dim b As New K.Prozess.Item
        b.ID = "QM2"
        Assert.Equal("", b.Save("", "u", "", cs))
        Assert.Equal("ID nicht definiert", New K.Prozess.Item().Save("", "u", "", cs))
        System.IO.File.Delete(file)

        ' Reading the BLOB uses SqlClient directly, which needs the connection string without its
        ' provider part.
        Using c As New System.Data.SqlClient.SqlConnection(gecko.Lib.Data.Db.RemoveProviderFromConnectString(cs))
            c.Open()
            Dim blob = CType(New System.Data.SqlClient.SqlCommand("SELECT CONTENT FROM Prozess WHERE ID='QM1'", c).ExecuteScalar(), Byte())
            Assert.Equal(bytes, blob)
        End Using
        Dim items As New K.Prozess.Items
        items.Read("", "", cs)
        Assert.Equal(2, items.List.Count)
        ' QM2 was saved without a Bezeichnung, and the list shows its ID "QM2" in that field.
        Assert.Equal("QM2", items.List(1).Bezeichnung)
        Assert.Equal("Baugesuch", K.Prozess.Bezeichnung("QM1", cs))

        ' This Rename takes (new ID, old ID): QM2 becomes QM3.
        Ok(K.Prozess.Rename("QM3", "QM2", cs))
        Assert.True(K.Prozess.IsExisting("QM3", cs))
        ' KPunkt.PROZESS_ID refers to QM1, so Delete refuses QM1 while the unreferenced QM3 goes.
        TestDb.Exec(cs, "INSERT INTO KPunkt (MODUL, BEREICH, ID, PROZESS_ID, LC) VALUES ('BAKO','B1','S1','QM1','N')")
        Assert.Contains("Referenzen", K.Prozess.Delete("QM1", cs)(0))
        Ok(K.Prozess.Delete("QM3", cs))
        Assert.False(K.Prozess.IsExisting("QM3", cs))
    End Sub

    ' ---- Stamm1: generic master data -------------------------------------------------------------
    <Fact>
    Public Sub Stamm1_SaveAndList()
        Dim cs = TestDb.NewDb("Stamm")
        Dim a As New K.Stamm1 With {.TYP = "K", .BereichID = "B1", .ID = "L1", .Bezeichnung = "Sitzung"}
        Dim b As New K.Stamm1 With {.TYP = "K", .BereichID = "B1", .ID = "L2", .Bezeichnung = "Akten"}
        ' L0 expired with GültigBis 31.12.2000. It is saved so the list calls below can show it
        ' left out.
        Dim old As New K.Stamm1 With {.TYP = "K", .BereichID = "B1", .ID = "L0", .GültigBis = "31.12.2000"}
        Assert.Equal("", a.Save1("u", cs))
        Assert.Equal("", b.Save1("u", cs))
        Assert.Equal("", old.Save1("u", cs))
        Assert.Equal("BEREICH nicht definiert", New K.Stamm1 With {.TYP = "K", .ID = "L3"}.Save1("u", cs))
        ' With both flags True the list starts with an empty key and leaves out the expired L0.
        ' With both False it holds the three rows L0, L1 and L2.
        Dim list = K.Stamm1.ToList("K", "B1", True, True, cs)
        Assert.Equal({"", "L1", "L2"}, list.Select(Function(kv) kv.Key).ToArray())
        Assert.Equal("Sitzung", list(1).Value)
        Assert.Equal(3, K.Stamm1.ToList("K", "B1", False, False, cs).Count)
        ' ToTable with True returns only the two current rows.
        Assert.Equal(2, K.Stamm1.ToTable("K", "B1", True, cs).Rows.Count)
        Assert.True(K.Stamm1.IsExisting("L1", "K", "B1", cs))
        ' An entry is keyed by ID, TYP and Bereich, so L1 under B2 does not exist.
        Assert.False(K.Stamm1.IsExisting("L1", "K", "B2", cs))
    End Sub

    ' ---- Strasse: street register ---------------------------------------------------------------
    <Fact>
    Public Sub Strasse_ImportAndDelete()
        Dim cs = TestDb.NewDb("Strasse", "v_plz", "GebEingang")
        Assert.Equal("", New K.PLZ.Item With {.PLZ = "6000", .OrtsName = "Luzern"}.Save("u", cs))
        Dim file = Path.Combine(Path.GetTempPath(), "kc14_" & Guid.NewGuid().ToString("N") & ".txt")
        ' Each line holds 15 tab-separated fields. The ESTRID comes first and the postcode 6000
        ' sixth. A trailing empty line is written so the import must cope with it.
        System.IO.File.WriteAllLines(file, {
            String.Join(vbTab, {"10001", "0", "9901", "LU", "1061", "6000", "0", "Bahnhofstrasse", "Bahnhofstr.", "B", "2", "1", "", "1", "1"}),
            String.Join(vbTab, {"10002", "0", "9901", "LU", "1061", "6000", "0", "Seeweg", "Seeweg", "S", "2", "1", "", "1", "2"}), ""}) ' ends with an empty line
        Dim imp As New K.Strasse.Import("u", cs)
        ' A missing file is reported through ErrorMessage rather than an exception.
        Assert.NotEqual("", imp.GetFile(file & ".missing").ErrorMessage)
        Dim res = imp.GetFile(file)
        System.IO.File.Delete(file)
        Assert.Equal("", res.ErrorMessage)
        For Each dr As DataRow In res.DataTable.Rows
            Assert.Equal("", imp.ReadRecord(dr))
        Next
        ' a second import finds the streets again by ESTRID
        For Each dr As DataRow In res.DataTable.Rows
            Assert.Equal("", imp.ReadRecord(dr))
        Next
        ' A street saved by hand without an ESTRID joins the two imported ones, which makes three.
        Assert.Equal("", New K.Strasse.Item With {.StrassenNameLang = "Gasse", .PlzNr = "6000"}.Save("u", cs))
        Dim items As New K.Strasse.Items
        items.Read("", "", cs)
        Assert.Equal(3, items.List.Count)
        ' Sorted by name the list reads Bahnhofstrasse, Gasse, Seeweg. Both hand-made and imported
        ' streets get the place name for 6000 from v_plz.
        Assert.Equal("Luzern", items.List(1).PlzName) ' looked up in v_plz
        Assert.Equal("Luzern", items.List(0).PlzName)
        Dim seeweg = items.List(2).StrassenID
        Dim bahnhof = items.List(0).StrassenID

        TestDb.Exec(cs, "INSERT INTO GebEingang (ID, STRID, LC) VALUES ('E1','" & bahnhof & "','N')")
        ' GebEingang.STRID points at Bahnhofstrasse, so Delete refuses it and names the
        ' referencing table.
        Assert.Contains("GebEingang", K.Strasse.Delete(bahnhof, True, cs)(0))
        Ok(K.Strasse.Delete(seeweg, True, cs))
        ' Deleting Seeweg only marks the row with LC 'J'. Read leaves such rows out, so two
        ' streets remain.
        Assert.Equal("J", TestDb.One(cs, "SELECT LC FROM Strasse WHERE ID='" & seeweg & "'"))
        Dim after As New K.Strasse.Items
        after.Read("", "", cs)
        Assert.Equal(2, after.List.Count)
    End Sub

    ' ---- Tarif: tariff positions -------------------------------------------------------------------
    Private Shared Function NewTarif(id As String, satz As String) As K.Tarif.Item
        Dim t As New K.Tarif.Item
        ' Every test tariff is TYP E in Bereich B1 with BASIS P. Only the ID and rate vary.
        t.TYP = "E" : t.ID = id : t.BEREICH = "B1" : t.BASIS = "P" : t.VSATZ = satz
        Return t
    End Function

    <Fact>
    Public Sub Tarif_SaveGetRenameDelete()
        Dim cs = TestDb.NewDb("Stamm", "Faktura")
        Assert.Equal("", NewTarif("T1", "120.5").Save("u", cs))
        Assert.Equal("", NewTarif("T2", "80").Save("u", cs))
        Dim noArea = NewTarif("T9", "1")
        noArea.BEREICH = ""
        Assert.Equal("BEREICH nicht definiert", noArea.Save("u", cs))
        Dim t1 = K.Tarif.GetItem("E", "T1", "B1", cs)
        ' VSATZ is read back with two decimals, so "120.5" becomes "120.50".
        Assert.Equal("120.50", t1.VSATZ)
        t1.VSATZ = "130"
        ' Saving the item from GetItem updates its row in place, so the list still holds only T1
        ' and T2.
        Assert.Equal("", t1.Save("u", cs)) ' edits the same row
        Assert.Equal("130.00", K.Tarif.GetItem("E", "T1", "B1", cs).VSATZ)
        t1.VSATZ = "123456.78"
        Assert.Equal("", t1.Save("u", cs))
        ' Large rates are formatted with thousands grouping. The expected text is built with the
        ' same format in the current culture, so separators match on any machine.
        Assert.Equal(123456.78D.ToString("#,##0.00"), K.Tarif.GetItem("E", "T1", "B1", cs).VSATZ)
        Dim items As New K.Tarif.Items("E")
        items.Read("BEREICH='B1'", "ID", cs)
        Assert.Equal(2, items.List.Count)
        Assert.True(K.Tarif.IsExisting("T2", "E", "B1", cs))

        Assert.Contains("besteht bereits", K.Tarif.Rename("T2", "T1", "E", "B1", cs)(0))
        ' Rename takes (old, new, TYP, Bereich). Moving onto T1 is refused, while T3 is free.
        Ok(K.Tarif.Rename("T2", "T3", "E", "B1", cs))
        Assert.True(K.Tarif.IsExisting("T3", "E", "B1", cs))
        Ok(K.Tarif.Delete("E", "T1", "B1", cs))
        ' After Delete, GetItem returns Nothing instead of an empty item.
        Assert.Null(K.Tarif.GetItem("E", "T1", "B1", cs))
    End Sub

    ' ---- Verfahrensschritt: procedure steps -----------------------------------------------------
    Private Shared Function NewStep(id As String, folge As String) As K.Verfahrensschritt.Item
        ' Each step belongs to a module (BAKO) and a Bereich. FolgeNr sets its place in the
        ' sequence.
        Dim v As New K.Verfahrensschritt.Item("BAKO")
        v.BereichID = "B1" : v.ID = id : v.FolgeNr = folge : v.Bezeichnung = "Schritt " & id
        Return v
    End Function

    <Fact>
    Public Sub Verfahrensschritt_SaveRenameAufhebenDelete()
        Dim cs = TestDb.NewDb("KPunkt", "PenPos", "Verfahren", "Mandant")
        Assert.Equal("", NewStep("S1", "1").Save("u", cs))
        Assert.Equal("", NewStep("S2", "2").Save("u", cs))
        ' A step without a sequence number is refused.
        Assert.Equal("FOLGE nicht definiert", NewStep("S3", "").Save("u", cs))
        Dim items As New K.Verfahrensschritt.Items("BAKO")
        items.Read("BEREICH='B1'", "", cs)
        Assert.Equal(2, items.List.Count)
        ' FolgeNr "1" is stored and read back padded to two digits as "01".
        Assert.Equal("01", items.List(0).FolgeNr)
        Assert.True(K.Verfahrensschritt.IsExisting("BAKO", "S2", "B1", False, cs))

        TestDb.Exec(cs, "INSERT INTO PenPos (FALLID, ZNR, ID, BEREICH, FOLGE, LC) VALUES ('F1','0','S1','B1','01','N')")
        TestDb.Exec(cs, "INSERT INTO Verfahren (FALLID, ZNR, MODUL, BEREICH, ID, LC) VALUES ('F1','0','BAKO','B1','S1','N')")
        ' Arguments are (module, Bereich, step, current value, new value, renumber flag). The
        ' current value "S1" does not match step S2's ID, so the rename is refused.
        Assert.Contains("stimmt nicht", K.Verfahrensschritt.Rename("BAKO", "B1", "S2", "S1", "S9", False, cs)(0))
        Assert.Contains("besteht bereits", K.Verfahrensschritt.Rename("BAKO", "B1", "S1", "S1", "S2", False, cs)(0))
        ' Renaming S1 to S9 rewrites the step ID in PenPos and Verfahren, and the description
        ' "Schritt S1" stays with the renamed step.
        Ok(K.Verfahrensschritt.Rename("BAKO", "B1", "S1", "S1", "S9", False, cs))
        Assert.Equal("S9", TestDb.One(cs, "SELECT ID FROM PenPos"))
        Assert.Equal("S9", TestDb.One(cs, "SELECT ID FROM Verfahren"))
        Assert.Equal("Schritt S1", K.Verfahrensschritt.Bezeichnung("BAKO", "B1", "S9", cs))
        ' renumber a step; a number named in the client settings (BAKO FELD1 = Baueingang) stays
        TestDb.Exec(cs, "INSERT INTO Mandant (ID, MODUL, FELD1, FELD2, FELD3, FELD4, LC) VALUES ('SYSTEM','BAKO','1','20','21','22','N')")
        ' With the flag True the fifth argument is a new sequence number. BAKO FELD1 '1' names
        ' sequence 01, so step S9 keeps its number and the message points to the program settings.
        Assert.Contains("Programmeinstellungen", K.Verfahrensschritt.Rename("BAKO", "B1", "S9", "01", "7", True, cs)(0))
        ' S2 moves from 02 to 5, stored padded as "05".
        Ok(K.Verfahrensschritt.Rename("BAKO", "B1", "S2", "02", "5", True, cs))
        Assert.Equal("05", K.Verfahrensschritt.FolgeNr("BAKO", "B1", "S2", cs))

        Assert.Contains("Referenzen", K.Verfahrensschritt.Delete("BAKO", "B1", "S9", cs)(0))
        ' Aufheben moves every reference from S9 to S2, including the FOLGE 05 in PenPos, and then
        ' removes S9. Delete had refused S9 because of those references.
        Ok(K.Verfahrensschritt.Aufheben("BAKO", "B1", "S9", "S2", cs))
        Assert.Equal("S2", TestDb.One(cs, "SELECT ID FROM PenPos"))
        Assert.Equal("05", TestDb.One(cs, "SELECT FOLGE FROM PenPos"))
        Assert.Equal("S2", TestDb.One(cs, "SELECT ID FROM Verfahren"))
        Assert.False(K.Verfahrensschritt.IsExisting("BAKO", "S9", "B1", False, cs))
    End Sub

    ' ---- Wohnung: dwelling register ---------------------------------------------------------------
    Private Shared Function NewWhg(nr As String, stock As String, zimmer As Integer) As K.Wohnung.Item
        Dim w As New K.Wohnung.Item
        w.GebäudeID = "G1" : w.EingangID = "E1" : w.WohnungsNrGecko = nr : w.Stockwerk = stock
        ' Each test dwelling is an existing (Bestehend) dwelling in building G1, entrance E1, with
        ' 72.6 m². Only number, floor and rooms vary.
        w.AnzahlZimmer = zimmer : w.Fläche = 72.6 : w.Status = K.Wohnung.Status.Bestehend
        Return w
    End Function

    <Fact>
    Public Sub Wohnung_SaveListDeactivate()
        Dim cs = TestDb.NewDb("Wohnung", "GebEingang", "BauDwelling", "Gebaeude")
        TestDb.Exec(cs, "INSERT INTO Gebaeude (ID, EGID, GSTAT, LC) VALUES ('G1','100','1004','N')")
        TestDb.Exec(cs, "INSERT INTO GebEingang (ID, GEBID, EINGNR, LC) VALUES ('E1','G1','1','N')")
        Dim w1 = NewWhg("1", "3101", 3)
        Dim w2 = NewWhg("2", "3102", 4)
        Assert.Equal("", w1.Save(K.Wohnung.Item.SaveRequest.None, "u", cs))
        Assert.Equal("", w2.Save(K.Wohnung.Item.SaveRequest.None, "u", cs))
        Dim bad = NewWhg("3", "3101", 1)
        bad.EingangID = ""
        ' A dwelling without an entrance ID is refused.
        Assert.Equal("ID Eingang nicht definiert", bad.Save(K.Wohnung.Item.SaveRequest.None, "u", cs))

        Dim dt = K.Wohnung.GetItems("G1", cs)
        ' GetItems returns a display table with these seven fixed columns, one row per listed
        ' dwelling of the building.
        Assert.Equal({"Eingang", "Nr", "EWID", "Stockwerk", "Zimmer", "m2", "Status"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal("1", dt.Rows(0)("Nr"))
        Assert.Equal(4, dt.Rows(1)("Zimmer"))
        ' After numbers 1 and 2 the next free dwelling number is "3".
        Assert.Equal("3", K.Wohnung.NextWhgNrGecko("G1", cs))

        ' Setting Aufgehoben with the year 2024 stores that year in WABBJ and drops the dwelling
        ' from GetItems.
        Assert.Equal("", K.Wohnung.UpdateStatus(w2.WohnungsID, K.Wohnung.Status.Aufgehoben, cs, 2024))
        Assert.Equal("2024", TestDb.One(cs, "SELECT WABBJ FROM Wohnung WHERE ID='" & w2.WohnungsID & "'"))
        Assert.Equal(1, K.Wohnung.GetItems("G1", cs).Rows.Count) ' Aufgehoben no longer listed
        ' A deactivated dwelling is no longer listed either. Its number stays used, so the next
        ' number is still "3".
        Ok(K.Wohnung.Deaktivieren(w1.WohnungsID, cs))
        Assert.Equal(0, K.Wohnung.GetItems("G1", cs).Rows.Count)
        Assert.Equal("3", K.Wohnung.NextWhgNrGecko("G1", cs)) ' numbers stay taken
        ' building status maps to the dwelling status of the same name
        Assert.Equal(K.Wohnung.Status.Aufgehoben, K.Wohnung.StatusCd(K.Gebäude.Status.Abgebrochen))
        Assert.Equal(K.Wohnung.Status.InBau, K.Wohnung.StatusCd(K.Gebäude.Status.InBau))
    End Sub
End Class
