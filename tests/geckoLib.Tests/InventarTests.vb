Imports gecko.Lib
Imports gecko.Lib.Karteien.Mandant

' Tests of Rapport, Stempelung, Inventar, Finanzbuchhaltung, Controlling, Basis.
Public Class InventarTests

    ''' <summary>
    ''' These are the tables the time-recording tests need, passed to TestDb.NewDb so each test
    ''' starts with all of them empty.
    ''' </summary>
    Private Shared ReadOnly RappTables As String() = {"Stunden", "Stamm", "StammJahr", "StammMonat", "SollStd", "SollStdDt", "Mandant", "MyInternCode", "ZeitKarte", "StdZuschlag"}

    ''' <summary>INSERT one row (LC 'N'); vals is the SQL value list.</summary>

    Private Sub Std(cs As String, id As String, ma As String, konto As String, datum As Date, menge As Double, Optional bereich As String = "B1")
        ' Besides DATUM as dd.MM.yyyy, the booking gets the sort key DATSORT as yyyy.MM.dd and
        ' JAHR, MONAT and TAG split out, with month and day two digits wide. MENGE is written with
        ' invariant culture so a value like 4.5 keeps its decimal point in the SQL text.
        Ins(cs, "Stunden", "ID, RESSOURCE, BEREICH, KONTO, DATUM, MENGE, VERRECH, MEHRZEIT, DATSORT, JAHR, MONAT, TAG",
            "'" & id & "','" & ma & "','" & bereich & "','" & konto & "','" & datum.ToString("dd.MM.yyyy") & "'," &
            menge.ToString(Globalization.CultureInfo.InvariantCulture) & ",'N',0,'" & datum.ToString("yyyy.MM.dd") & "','" &
            datum.Year & "','" & datum.Month.ToString("00") & "','" & datum.Day.ToString("00") & "'")
    End Sub

    Private Sub Konto(cs As String, id As String, vcode As String, Optional bereich As String = "B1", Optional kore As String = "N", Optional kst As String = "")
        ' The activity type is a TYP K row in Stamm. Its cost centre goes into the KONTO column,
        ' and GULTIGVON and GULTIGBIS are set to '-'.
        Ins(cs, "Stamm", "TYP, ID, BEREICH, BEZ, VCODE, KORE, KONTO, GULTIGVON, GULTIGBIS", "'K','" & id & "','" & bereich & "','Konto " & id & "','" & vcode & "','" & kore & "','" & kst & "','-','-'")
    End Sub

    ' Employee M1 with plan P1 (TAG1..5 = tag h, PENSUM 100) for 2025.
    Private Sub Mitarbeiter(cs As String, tag As Double, Optional maxGlz As Double = 0, Optional esGlz As Double = 0)
        ' The values are written with invariant culture for the same reason as in Std: the decimal
        ' point must survive inside the SQL text.
        Ins(cs, "Stamm", "TYP, ID, BEZ, GULTIGVON, GULTIGBIS, EsGLZ", "'M','M1','Muster','-','-'," & esGlz.ToString(Globalization.CultureInfo.InvariantCulture))
        Ins(cs, "StammJahr", "JAHR, ID, TYP, STDPLAN, PENSUM, STDSOLL, MAXGLZ", "'2025','M1','M','P1',100,0," & maxGlz.ToString(Globalization.CultureInfo.InvariantCulture))
        Dim t = tag.ToString(Globalization.CultureInfo.InvariantCulture)
        ' The plan row fills only TAG1 to TAG5, so days 6 and 7 carry no target hours.
        Ins(cs, "SollStd", "ID, JAHR, KALENDER, TAG1, TAG2, TAG3, TAG4, TAG5", "'P1','2025','-'," & t & "," & t & "," & t & "," & t & "," & t)
    End Sub

    <Fact>
    Public Sub HourTotals()
        Dim cs = TestDb.NewDb(RappTables)
        ' K1 has VCODE V and A1 has VCODE F; the difference between the two day totals below comes
        ' from this code.
        Konto(cs, "K1", "V") : Konto(cs, "A1", "F")
        Std(cs, "s1", "M1", "K1", #3/3/2025#, 4) : Std(cs, "s2", "M1", "A1", #3/3/2025#, 2)
        ' M2's 9 hours on the same day must not reach any of M1's totals.
        Std(cs, "s3", "M2", "K1", #3/3/2025#, 9)
        ' TagesTotal adds both of M1's bookings, 4 + 2 = 6, while TagesTotalAnwesend counts only
        ' the 4 hours on K1 and leaves out the F-coded A1.
        Assert.Equal(6.0, Rapport.Data.TagesTotal("M1", #3/3/2025#, cs))
        Assert.Equal(4.0, Rapport.Data.TagesTotalAnwesend("M1", #3/3/2025#, cs))
        Dim p As New CurrentParameter()
        p.LoadParameterRappKonten(cs)
        ' LoadParameterRappKonten must run before TotalHrs, which receives the loaded parameters.
        ' March gives 6, and April, with no bookings, gives 0.
        Assert.Equal(6.0F, Rapport.Stunden.TotalHrs("M1", 2025, 3, False, p, cs))
        Assert.Equal(0.0F, Rapport.Stunden.TotalHrs("M1", 2025, 4, False, p, cs))
        ' The yearly actual-hours table for M1 has two rows, for the bookings on K1 and A1.
        Dim dt = Rapport.Stunden.GetStundenSummeIST("M1", "2025", p, True, cs)
        Assert.Equal(2, dt.Rows.Count)
        ' a night surcharge 22:00-06:00 applies before and after midnight
        Ins(cs, "StdZuschlag", "ID, STDPLAN, WOCHENTAGE, VON, BIS, ZWERT, GWERT", "'Z1','P1','24.12','22:00','06:00',1.5,2")
        ' The surcharge window 22:00 to 06:00 crosses midnight. One hour at 22:00 to 23:00 yields
        ' the money value GWERT 2, and one hour at 02:00 to 03:00 yields the time value ZWERT 1.5,
        ' so both sides of midnight are matched.
        Assert.Equal(2.0F, Rapport.Stunden.Zeitzuschlag("P1", "24.12.2025", "22:00", "23:00", "M1", cs).Geld)
        Assert.Equal(1.5F, Rapport.Stunden.Zeitzuschlag("P1", "24.12.2025", "02:00", "03:00", "M1", cs).Zeit)
    End Sub

    <Fact>
    Public Sub CheckEingabe()
        Dim cs = TestDb.NewDb(RappTables)
        ' KORE S together with the cost centre KS100 makes the check copy KS100 into the entry.
        Konto(cs, "K1", "V", "B1", "S", "KS100")
        ' The cost centre itself must exist as a TYP S row in Stamm.
        Ins(cs, "Stamm", "TYP, ID, BEZ, GULTIGVON, GULTIGBIS", "'S','KS100','Kostenstelle','-','-'")
        ' The allocation table is loaded once per area and then passed to every CheckEingabe call.
        Dim tab = Rapport.Prüfung.LoadKontierungsTabelle("B1", cs)
        Dim it As New Rapport.Stunden.Item With {.KontoID = "K1", .BereichID = "B1", .RessourceID = "M1", .BuchDatum = "03.03.2025", .ZeitVon = "08:00", .ZeitBis = "12:00", .Ansatz = "0"}
        Dim r = Rapport.Prüfung.CheckEingabe(it, tab, "", True)
        Assert.Equal("", r.ErrorMessage)
        Assert.Equal("KS100", r.BelegItem.KostenstelleID)
        ' The quantity comes from the times: 08:00 to 12:00 is 4 hours, and in the next entry
        ' 13:00 to 15:00 is 2.
        Assert.Equal(4.0, CDbl(r.BelegItem.Menge))
        Dim it2 As New Rapport.Stunden.Item With {.KontoID = "K1", .BereichID = "B1", .RessourceID = "M1", .BuchDatum = "03.03.2025", .ZeitVon = "13:00", .ZeitBis = "15:00", .Ansatz = "0"}
        Assert.Equal(2.0, CDbl(Rapport.Prüfung.CheckEingabe(it2, tab, "", True).BelegItem.Menge))
        ' unknown activity type in that area
        Dim bad As New Rapport.Stunden.Item With {.KontoID = "K9", .BereichID = "B1", .RessourceID = "M1", .BuchDatum = "03.03.2025", .ZeitVon = "08:00", .ZeitBis = "09:00"}
        ' K9 is not in B1's allocation table, so the result carries error text.
        Assert.NotEqual("", Rapport.Prüfung.CheckEingabe(bad, tab, "", True).ErrorMessage)
        ' Without an allocation table the check also fails with a message instead of an exception.
        Assert.NotEqual("", Rapport.Prüfung.CheckEingabe(it, Nothing, "", True).ErrorMessage)
    End Sub

    <Fact>
    Public Sub LocksAndErrorList()
        Dim cs = TestDb.NewDb(RappTables)
        ' A BUCHJ row for 2024 with OPTION1 J makes every date in 2024 a closed period, while 2025
        ' stays open.
        Ins(cs, "MyInternCode", "GRUPPE, ID, BEZ, OPTION1", "'BUCHJ','2024','Jahr 2024','J'")
        Assert.True(Rapport.Data.BuchPeriodeIsClosed("15.06.2024", False, cs))
        Assert.False(Rapport.Data.BuchPeriodeIsClosed("15.06.2025", False, cs))
        ' A text that is not a date counts as not closed.
        Assert.False(Rapport.Data.BuchPeriodeIsClosed("kein Datum", False, cs))
        Konto(cs, "K1", "V")
        Std(cs, "s1", "M1", "K1", #3/3/2025#, 4)
        ' The account XX has no Stamm row, so this booking is the only one flagged. The valid
        ' booking s1 is not listed.
        Std(cs, "s2", "M1", "XX", #3/4/2025#, 1)
        Dim dt = Rapport.Data.GetFehlerhafteEintragungen("M1", cs)
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("ID Leistungsart nicht definiert", dt.Rows(0)("NOTIZ"))
        Assert.Equal("s2", dt.Rows(0)("ID"))
        ' a date text of six characters is flagged, not an error for the whole list
        Ins(cs, "Stunden", "ID, RESSOURCE, BEREICH, KONTO, DATUM, MENGE, VERRECH, MEHRZEIT, DATSORT", "'s3','M1','B1','K1','5.3.25',1,'N',0,'2025.03.05'")
        dt = Rapport.Data.GetFehlerhafteEintragungen("M1", cs)
        Assert.Equal(2, dt.Rows.Count)
        ' The six-character date 5.3.25 adds its own row with the note "Falsches Buchungsdatum",
        ' and the XX row stays in the list.
        Assert.Equal("Falsches Buchungsdatum", dt.Select("ID='s3'")(0)("NOTIZ"))
        ' K1 has no lock, so it is not reported as blocked.
        Assert.False(Rapport.Data.KontoIsGesperrt("K1", "B1", True, cs))
    End Sub

    <Fact>
    Public Sub HoursEntries()
        Dim cs = TestDb.NewDb(RappTables)
        For Each d In {"03.03.2025", "04.03.2025"}
            Dim it As New Rapport.Stunden.Item With {.BereichID = "B1", .RessourceID = "M1", .KontoID = "K1", .BuchDatum = d, .Menge = "4", .ZeitVon = "08:00", .ZeitBis = "12:00"}
            ' Add returns an empty string on success; each date creates one booking.
            Assert.Equal("", it.Add("u", cs, ""))
        Next
        Dim bad As New Rapport.Stunden.Item With {.BereichID = "B1", .RessourceID = "M1", .BuchDatum = "03.03.2025"}
        ' An entry without an activity type is rejected by Save with the message "KONTO nicht
        ' definiert".
        Assert.Equal("KONTO nicht definiert", bad.Save("u", cs))
        Dim items As New Rapport.Stunden.Items
        items.Read("RESSOURCE='M1'", "DATSORT", cs)
        Assert.Equal(2, items.List.Count)
        ' New booking IDs are 36 characters long, the length of a GUID written with hyphens.
        Assert.Equal(36, items.List(0).BelegID.Length)
        ' Add derives DATSORT from BuchDatum in the form yyyy.MM.dd.
        Assert.Equal("2025.03.03", Value(cs, "SELECT DATSORT FROM Stunden WHERE ID='" & items.List(0).BelegID & "'"))
        Assert.Equal("", Rapport.Stunden.Storniere(items.List(0).BelegID, "M1", cs))
        ' Cancelling keeps the row and sets LC to J.
        Assert.Equal("J", Value(cs, "SELECT LC FROM Stunden WHERE ID='" & items.List(0).BelegID & "'"))
        ' An empty ID is rejected with the message "ID nicht definiert".
        Assert.Equal("ID nicht definiert", Rapport.Stunden.Storniere("", "M1", cs))
    End Sub

    <Fact>
    Public Sub HourlyRates()
        Dim cs = TestDb.NewDb(RappTables)
        Ins(cs, "Stamm", "TYP, ID, BEZ, GULTIGVON, GULTIGBIS, VSATZ", "'M','M1','Muster','-','-',80")
        Ins(cs, "StammJahr", "JAHR, ID, TYP, VSATZ", "'2025','M1','M',95")
        Ins(cs, "StammJahr", "JAHR, ID, TYP, VSATZ", "'2025','M2','M',110")
        ' The yearly rate for 2025 (95) takes precedence over the 80 stored on the employee.
        Assert.Equal(95.0F, Rapport.Data.StdAnsatz("M1", "03.03.2025", "", cs))
        ' M2 has only a yearly row and no Stamm row, and still gets its rate of 110.
        Assert.Equal(110.0F, Rapport.Data.StdAnsatz("M2", "03.03.2025", "", cs))
    End Sub

    <Fact>
    Public Sub MonthlyTarget()
        Dim cs = TestDb.NewDb(RappTables)
        Mitarbeiter(cs, 8.4)
        Dim p As New CurrentParameter()
        p.LoadParameterRappKonten(cs)
        ' 1 March 2025 is a Saturday, so 3 to 7 March are five workdays: 5 × 8.4 = 42. The value
        ' is rounded because 8.4 is not exact in binary.
        Assert.Equal(42.0, Math.Round(Rapport.Data.MonatsSollPer("M1", "07.03.2025", p, cs), 2))
        ' A text that is not a date gives 0.
        Assert.Equal(0.0F, Rapport.Data.MonatsSollPer("M1", "kein Datum", p, cs))
        ' March 2025 has 21 workdays (3 to 7, 10 to 14, 17 to 21, 24 to 28 and the 31st), and 21 ×
        ' 8 = 168.
        Assert.Equal(168.0F, Rapport.Data.RechneMonatssoll("P1", "", {8, 8, 8, 8, 8}, "03.2025", cs))
        ' plan month target 155 h in March (31 days): hired in an earlier year counts the month from
        ' day 1, hired on 10.03. counts the 11 days up to 20.03.
        TestDb.Exec(cs, "UPDATE SollStd SET MONAT03=155")
        TestDb.Exec(cs, "UPDATE Stamm SET GULTIGVON='15.01.2024' WHERE ID='M1'")
        ' The plan's value for the month is used, 155 hours, because the employee was hired in an
        ' earlier year.
        Assert.Equal(155.0, Rapport.Data.Monatssoll("M1", #3/31/2025#, cs), 3)
        TestDb.Exec(cs, "UPDATE Stamm SET GULTIGVON='10.03.2025' WHERE ID='M1'")
        ' 155 hours over 31 days is 5 hours a day, and the 11 days from 10 to 20 March give 55.
        Assert.Equal(55.0, Rapport.Data.Monatssoll("M1", #3/20/2025#, cs), 3)
    End Sub

    <Fact>
    Public Sub BucheVerfallGLZ()
        Dim cs = TestDb.NewDb(RappTables)
        ' The employee gets 8 hours a day, a maximum flexitime balance of 20 and a carried-over
        ' balance of 18.
        Mitarbeiter(cs, 8, 20, 18)
        Konto(cs, "K1", "V") : Konto(cs, "KV", "K")
        ' January 2025: 23 workdays x 8 = 184 target, 191 booked -> +7; carry 18 -> 25 > 20
        Std(cs, "s1", "M1", "K1", #1/15/2025#, 191)
        Dim p As New CurrentParameter()
        Dim oldKto = p.RappKtoVerfallGLZ ' tenant settings are shared: restore at the end
        p.RappKtoVerfallGLZ = "KV"
        p.LoadParameterRappKonten(cs)
        Try
        Dim saldo = Rapport.Zeitsaldo.Read("M1", "2025", p, cs)
        ' These values come straight from the setup: MAXGLZ 20, EsGLZ 18, 191 hours booked in
        ' January and a January target of 23 × 8 = 184.
        Assert.Equal(20.0F, saldo.MaxGLZ)
        Assert.Equal(18.0F, saldo.Vortrag_Std_Glz)
        Assert.Equal(191.0F, saldo.IST_LP_Monat_Std(0))
        Assert.Equal(184.0F, saldo.SOLL_LP_Monat_Std(0))
        ' The arguments ask for month 1 of 2025 in area B1.
        Assert.Equal("", Rapport.Data.BucheVerfallGLZ("M1", "B1", "2025", "1", False, p, cs))
        Dim dt = Rows(cs, "SELECT DATUM, MENGE, BUCHTXT FROM Stunden WHERE KONTO='KV'")
        Assert.Equal(1, dt.Rows.Count)
        ' The expiry booking is dated on the last day of the month.
        Assert.Equal("31.01.2025", dt.Rows(0)("DATUM"))
        ' The balance of 25 is 5 over the maximum of 20, so 5 hours are booked on the account KV.
        Assert.Equal(5.0, Math.Round(CDbl(dt.Rows(0)("MENGE")), 2))
        Assert.Equal("Autom. Buchung Verfall GLZ-Saldo", dt.Rows(0)("BUCHTXT"))
        ' the expiry booking lowers the balance, so a second run books nothing more
        Assert.Equal("", Rapport.Data.BucheVerfallGLZ("M1", "B1", "2025", "1", False, p, cs))
        ' COUNT(LC) counts rows whose LC is set, which here is the one expiry booking.
        Assert.Equal("1", Value(cs, "SELECT COUNT(LC) FROM Stunden WHERE KONTO='KV'"))
        Finally
            p.RappKtoVerfallGLZ = oldKto
        End Try
    End Sub

    <Fact>
    Public Sub Zeitsaldo_CarriesEarlierYearsAndDerivesMaxFromPlan()
        Dim cs = TestDb.NewDb(RappTables)
        ' The carried-over balance is 2; the maximum is derived later from the plan.
        Mitarbeiter(cs, 8, 0, 2)
        ' The plan allows 40 hours and the 2025 workload is set to 50 percent.
        TestDb.Exec(cs, "UPDATE SollStd SET MAXGLZ=40")
        TestDb.Exec(cs, "UPDATE StammJahr SET PENSUM=50")
        ' For 2024 the employee is given plan P0, whose daily hours are all 0.
        Ins(cs, "StammJahr", "JAHR, ID, TYP, STDPLAN, PENSUM, STDSOLL", "'2024','M1','M','P0',100,0")
        Ins(cs, "SollStd", "ID, JAHR, KALENDER, TAG1, TAG2, TAG3, TAG4, TAG5", "'P0','2024','-',0,0,0,0,0")
        ' The activity types K1 (V), G1 (G) and C1 (C) are the ones the balance treats
        ' differently.
        Konto(cs, "K1", "V") : Konto(cs, "G1", "G") : Konto(cs, "C1", "C")
        Dim p As New CurrentParameter()
        p.LoadParameterRappKonten(cs)
        ' 2024: no daily plan -> tenant normal hours 8 h/day; book exactly the target plus 3 h credit
        Dim soll2024 As Double = 0
        For m = 1 To 12
            ' The target is built month by month from each month's last day, so the booking below
            ' exactly matches the target the balance uses.
            soll2024 += Rapport.Data.MonatsSollPer("M1", New Date(2024, m, Date.DaysInMonth(2024, m)).ToString("dd.MM.yyyy"), p, cs)
        Next
        Std(cs, "a", "M1", "K1", #6/3/2024#, soll2024)
        ' These 3 hours are booked on the G account and become the credit carried into 2025.
        Std(cs, "b", "M1", "G1", #6/4/2024#, 3)
        ' This is February 2025, array index 1 in IST_LP_Monat_Std.
        Std(cs, "c", "M1", "C1", #2/4/2025#, 4)
        Dim s = Rapport.Zeitsaldo.Read("M1", "2025", p, cs)
        ' The plan maximum of 40 scaled by the 50 percent workload gives 20.
        Assert.Equal(20.0F, s.MaxGLZ)
        ' The carry is the starting balance of 2 plus the 3-hour credit; the 2024 target and
        ' actual hours cancel out.
        Assert.Equal(5.0, Math.Round(s.Vortrag_Std_Glz, 2))
        ' GLZ taken as free time (C) is no IST
        Assert.Equal(0.0F, s.IST_LP_Monat_Std(1))
    End Sub

    <Fact>
    Public Sub ClockInOut()
        Dim cs = TestDb.NewDb(RappTables)
        Assert.Equal("Gehen ohne Kommen-Stempelung nicht möglich.", Rapport.Stempelung.AutoStempel("M1", True, "u", cs, "07:00")(0))
        Assert.Equal("", Rapport.Stempelung.AutoStempel("M1", False, "u", cs, "07:30")(0))
        ' A second arrival while the first is still open is refused.
        Assert.Equal("Erneutes Kommen ohne vorhergendes Gehen nicht möglich.", Rapport.Stempelung.AutoStempel("M1", False, "u", cs, "07:40")(0))
        ' The leave at 11:45 closes the row opened at 07:30 instead of adding a new one.
        Assert.Equal("", Rapport.Stempelung.AutoStempel("M1", True, "u", cs, "11:45")(0))
        Dim dt = Rows(cs, "SELECT ID, VON, BIS, LFNR, ZIST FROM ZeitKarte WHERE RESSOURCE='M1'")
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("07:30", dt.Rows(0)("VON"))
        Assert.Equal("11:45", dt.Rows(0)("BIS"))
        Assert.Equal("1", dt.Rows(0)("LFNR").ToString)
        ' ZIST is the length in hours: 07:30 to 11:45 is 4 hours 15 minutes, or 4.25. LFNR numbers
        ' the row as 1.
        Assert.Equal(4.25, CDbl(dt.Rows(0)("ZIST")))
        ' The arrival at 13:00 opens a second row, so Read finds two.
        Assert.Equal("", Rapport.Stempelung.AutoStempel("M1", False, "u", cs, "13:00")(0))
        Dim items As New Rapport.Stempelung.Items
        items.Read("RESSOURCE='M1'", "LFNR", cs)
        Assert.Equal(2, items.List.Count)
        ' GetLastEntry returns 11:45 as Geht, even though the later 13:00 arrival is still open.
        Assert.Equal("11:45", New Rapport.Stempelung.Item().GetLastEntry("M1", Date.Today.ToString("dd.MM.yyyy"), cs).Geht)
        ' Deleting the first row by its ID leaves only the 13:00 row.
        Assert.Equal("", Rapport.Stempelung.Delete(dt.Rows(0)("ID").ToString, "M1", cs)(0))
        Assert.Equal("1", Value(cs, "SELECT COUNT(LC) FROM ZeitKarte"))
    End Sub

    <Fact>
    Public Sub Stempelung_Validate_UsesWholeDuration()
        ' Times in order are valid, even the 5-minute span 08:00 to 08:05.
        Assert.True(Rapport.Stempelung.Validate("08:00", "10:00"))
        Assert.True(Rapport.Stempelung.Validate("08:00", "08:05"))
        ' A reversed range and an empty start are both invalid.
        Assert.False(Rapport.Stempelung.Validate("10:00", "08:00"))
        Assert.False(Rapport.Stempelung.Validate("", "08:00"))
    End Sub

    <Fact>
    Public Sub DailyCheck()
        Dim cs = TestDb.NewDb(RappTables)
        ' The two stamps of 3 March leave a midday break of only 10 minutes, from 12:00 to 12:10.
        Ins(cs, "ZeitKarte", "ID, RESSOURCE, DATUM, DATSORT, LFNR, FZ, VON, BIS, ZIST", "'z1','M1','03.03.2025','2025.03.03','1','V','09:00','12:00',3")
        Ins(cs, "ZeitKarte", "ID, RESSOURCE, DATUM, DATSORT, LFNR, FZ, VON, BIS, ZIST", "'z2','M1','03.03.2025','2025.03.03','2','N','12:10','17:00',4.83")
        ' The plan asks for at least a 30-minute midday break and sets the morning block time to
        ' start at 08:30.
        Dim plan As New Karteien.Stundenplan.Item With {.PzMinMittag = 30, .PzMaxStunden = 9, .BetriebszeitStart = "06:00", .BetriebszeitEnde = "19:00",
            .BlockzeitVormittagStart = "08:30", .BlockzeitVormittagEnde = "11:30", .BlockzeitNachmittagStart = "14:00", .BlockzeitNachmittagEnde = "16:30"}
        ' Kontrollliste supplies the list of checks that Kontrolle runs for the one employee and
        ' day.
        Dim r = Rapport.Stempelung.Kontrolle(Rapport.Stempelung.Kontrollliste(), "M1", "03.03.2025", plan, cs)
        Assert.True(String.IsNullOrEmpty(r.ErrMessage))
        Dim hints = r.dtInput.Rows.Cast(Of DataRow).Select(Function(x) x("Hinweis").ToString).ToList
        ' The test expects exactly two hints. The arrival at 09:00 is after the block start of
        ' 08:30, and the 10-minute break is under the 30-minute minimum, which the hint writes as
        ' 10.00.
        Assert.Equal(2, hints.Count)
        Assert.True(hints.Contains("KOMMEN (09:00) nach Beginn Blockzeit (08:30)"), String.Join("|", hints))
        Assert.True(hints.Any(Function(h) h.StartsWith("Ausstempelung Mittag nur 10.00 Minuten")), String.Join("|", hints))
        ' A start of operating time that is not a time makes the whole check return an error
        ' message instead of hints.
        plan.BetriebszeitStart = "x"
        Assert.NotEqual("", Rapport.Stempelung.Kontrolle(Rapport.Stempelung.Kontrollliste(), "M1", "03.03.2025", plan, cs).ErrMessage)
    End Sub

    <Fact>
    Public Sub Verteilen()
        Dim cs = TestDb.NewDb(RappTables)
        Konto(cs, "P1", "P") : Konto(cs, "I1", "I")
        ' 8 hours are clocked for the day.
        Ins(cs, "ZeitKarte", "ID, RESSOURCE, DATUM, DATSORT, LFNR, FZ, VON, BIS, ZIST", "'z1','M1','03.03.2025','2025.03.03','1','V','08:00','16:00',8")
        ' 7.5 hours are booked, 3 + 4.5, on the accounts P1 and I1.
        Std(cs, "a", "M1", "P1", #3/3/2025#, 3) : Std(cs, "b", "M1", "I1", #3/3/2025#, 4.5)
        Dim p As New CurrentParameter()
        p.LoadParameterRappKonten(cs)
        ' Verteilen needs the account parameters, so LoadParameterRappKonten is called first.
        Assert.Equal("", Rapport.Stempelung.Verteilen("M1", #3/3/2025#, p, cs))
        ' Each line is scaled by 8 / 7.5, so 3 becomes 3.2 and 4.5 becomes 4.8.
        Assert.Equal(3.2, Math.Round(CDbl(Value(cs, "SELECT MENGE FROM Stunden WHERE ID='a'")), 4))
        Assert.Equal(4.8, Math.Round(CDbl(Value(cs, "SELECT MENGE FROM Stunden WHERE ID='b'")), 4))
    End Sub

    <Fact>
    Public Sub Verteilen_RoundsTheLastLineToTheClockedTotal()
        Dim cs = TestDb.NewDb(RappTables)
        Konto(cs, "P1", "P")
        Ins(cs, "ZeitKarte", "ID, RESSOURCE, DATUM, DATSORT, LFNR, FZ, VON, BIS, ZIST", "'z1','M1','03.03.2025','2025.03.03','1','V','08:00','16:00',8")
        ' 7 hours are booked, 2.5 + 2.5 + 2, against 8 clocked.
        Std(cs, "a", "M1", "P1", #3/3/2025#, 2.5) : Std(cs, "b", "M1", "P1", #3/3/2025#, 2.5) : Std(cs, "c", "M1", "P1", #3/3/2025#, 2)
        Dim p As New CurrentParameter()
        p.LoadParameterRappKonten(cs)
        Assert.Equal("", Rapport.Stempelung.Verteilen("M1", #3/3/2025#, p, cs))
        ' Scaling by 8/7 gives repeating fractions such as 2.857142…, yet the total comes to
        ' exactly 8 after rounding to six places.
        Assert.Equal(8.0, Math.Round(CDbl(Value(cs, "SELECT SUM(MENGE) FROM Stunden")), 6))
        ' a difference of 2 hours or more is not spread
        TestDb.Exec(cs, "UPDATE ZeitKarte SET ZIST=12")
        ' Now the clocked time is 12, a difference of 12 − 8 = 4 hours from the bookings.
        Assert.Equal("", Rapport.Stempelung.Verteilen("M1", #3/3/2025#, p, cs))
        ' The total stays at the 8 hours from the first run.
        Assert.Equal(8.0, Math.Round(CDbl(Value(cs, "SELECT SUM(MENGE) FROM Stunden")), 6))
    End Sub

    Private Shared Function ObjektDef() As String
        ' Every call writes its own temporary file, so the tests do not share one definition.
        Dim f = Path.Combine(Path.GetTempPath(), "objdef-" & Guid.NewGuid().ToString("N") & ".xml")
        ' The definition holds a stempelung node with the elements CODE and KONTO.
        File.WriteAllText(f, "<ObjektDef><stempelung><CODE>5</CODE><KONTO>F1</KONTO></stempelung></ObjektDef>")
        Return f
    End Function

    <Fact>
    Public Sub PresentoImport()
        Dim cs = TestDb.NewDb(RappTables)
        Ins(cs, "Stamm", "TYP, ID, BEREICH, BEZ, GULTIGVON, GULTIGBIS", "'M','M1','B1','Muster','-','-'")
        ' The Presento data lives in a second, separate database with its own tables PERSSTAM and
        ' STEMP.
        Dim pz = TestDb.NewConnectString()
        TestDb.Exec(pz, "CREATE TABLE PERSSTAM (PERSNR int, PERSONALNR int)")
        TestDb.Exec(pz, "CREATE TABLE STEMP (PERSNR int, DATUM datetime, ZEIT int, STMTYP varchar(2), STMCODE varchar(5))")
        ' The personnel number 1017 leads through PERSSTAM to PERSNR 17, the number used in STEMP.
        TestDb.Exec(pz, "INSERT INTO PERSSTAM (PERSNR, PERSONALNR) VALUES (17, 1017)")
        For Each d In {"2025-03-03", "2025-03-04"}
            ' ZEIT is given in minutes since midnight: 450 is 07:30 and 720 is 12:00. STMTYP 1 and
            ' 2 form the pair that becomes VON and BIS.
            TestDb.Exec(pz, "INSERT INTO STEMP (PERSNR, DATUM, ZEIT, STMTYP, STMCODE) VALUES (17, '" & d & "', 450, '1', '0')")
            TestDb.Exec(pz, "INSERT INTO STEMP (PERSNR, DATUM, ZEIT, STMTYP, STMCODE) VALUES (17, '" & d & "', 720, '2', '0')")
        Next
        Dim imp As New Stempelung.Presento()
        ' Both days up to and including the end date of 4 March are imported, giving two rows.
        Assert.Equal("", imp.ImportiereStempelungen("M1", "1017", #3/4/2025#, ObjektDef(), pz, cs))
        Dim dt = Rows(cs, "SELECT DATUM, VON, BIS, FZ, BUCHCODE FROM ZeitKarte WHERE RESSOURCE='M1' ORDER BY DATSORT")
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal("03.03.2025", dt.Rows(0)("DATUM"))
        Assert.Equal("07:30", dt.Rows(0)("VON"))
        Assert.Equal("12:00", dt.Rows(0)("BIS"))
        ' The morning pair comes out with FZ V and BUCHCODE I.
        Assert.Equal("V", dt.Rows(0)("FZ"))
        Assert.Equal("I", dt.Rows(0)("BUCHCODE"))
        ' a personnel number unknown to Presento
        Assert.StartsWith("Presento: Personal-Nr. 999", imp.ImportiereStempelungen("M1", "999", #3/4/2025#, ObjektDef(), pz, cs))
    End Sub

    <Fact>
    Public Sub KrutecImport()
        Dim cs = TestDb.NewDb(RappTables)
        Ins(cs, "Stamm", "TYP, ID, BEREICH, BEZ, GULTIGVON, GULTIGBIS", "'M','M1','B1','Muster','-','-'")
        Dim dir = Path.Combine(Path.GetTempPath(), "krutec-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim txt = Path.Combine(dir, "export.txt")
        ' The semicolon-separated lines hold person, date, time and K or G. The line for person 18
        ' must be skipped.
        File.WriteAllText(txt, "17;03.03.2025;07:30;K;" & vbCrLf & "17;03.03.2025;12:00;G;" & vbCrLf &
                               "17;04.03.2025;13:00;K;" & vbCrLf & "17;04.03.2025;17:30;G;" & vbCrLf & "18;03.03.2025;08:00;K;" & vbCrLf)
        Dim od = ObjektDef()
        Dim cfg = Path.Combine(dir, "gecko.xml")
        ' The config file points the system entry pPathObjektDef at the definition file and the
        ' RAPP entry pConnectExtPZ at the export text.
        File.WriteAllText(cfg, "<gecko><SYSTEM><id>pPathObjektDef</id><value>" & od & "</value></SYSTEM><RAPP><id>pConnectExtPZ</id><value>" & txt & "</value></RAPP></gecko>")
        ' The config file has to be set before GetStempelungen, which reads its paths from it.
        Assert.Equal("", WinClient.SetCurrentConfigFile("u", cfg))
        Assert.Equal(Stempelung.Umsystem.FirmaID.Krutec, Stempelung.Umsystem.GetFirmaID("krutec"))
        ' An empty name falls back to Presento.
        Assert.Equal(Stempelung.Umsystem.FirmaID.Presento, Stempelung.Umsystem.GetFirmaID(""))
        Dim imp As New Stempelung.Umsystem()
        ' The year and month are passed as text, here March 2025.
        Assert.Equal("", imp.GetStempelungen("M1", "17", "2025", "3", "u", cs))
        Dim dt = Rows(cs, "SELECT DATUM, VON, BIS, FZ, BUCHCODE FROM ZeitKarte WHERE RESSOURCE='M1' ORDER BY DATSORT")
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal("07:30", dt.Rows(0)("VON"))
        Assert.Equal("12:00", dt.Rows(0)("BIS"))
        Assert.Equal("V", dt.Rows(0)("FZ"))
        Assert.Equal("I", dt.Rows(0)("BUCHCODE"))
        ' The afternoon pair on 4 March, 13:00 to 17:30, gets FZ N.
        Assert.Equal("N", dt.Rows(1)("FZ"))
    End Sub

    ''' <summary>
    ''' These are the tables for the asset tests. Portal_Handbuch and QmsPendenz are also needed
    ''' although no test reads them.
    ''' </summary>
    Private Shared ReadOnly InvTables As String() = {"Inventar", "InventarBuch", "InventarHist", "InventarKlasse", "InventarDok", "Stamm", "MyInternCode", "Mandant", "Portal_Handbuch", "QmsPendenz"}

    Private Shared Function Klasse500(cs As String) As String
        ' With a life of 4 years, class 500 depreciates a value of 10000 by 2500 a year. Its
        ' accounts 1409, 3300 and 3301 reappear in the bookings below.
        Dim k As New Inventar.Klasse.Item With {.AreaID = "A1", .KlasseID = "500", .Bezeichnung = "Hochbauten", .AbschreibungsMethode = "0",
            .NutzungsdauerHRM1 = 4, .NutzungsdauerHRM2 = 4, .KontoWertberichtigung = "1409", .KontoAbschreibung = "3300", .KontoKalkAbschreibung = "3301", .Kategorie = "1400"}
        Return k.Save("u", cs)
    End Function

    Private Shared Function Anlage(nr As String, bilanzwert As Double) As Inventar.Anlage.Item
        ' Each asset is saved with a balance, class 500, the stock account 1400 and the dates
        ' 01.07.2024.
        Return New Inventar.Anlage.Item With {.AreaID = "A1", .InventarNr = nr, .InventarZNR = "0", .InventarTYP = Inventar.Anlage.TYP.MitSaldoführung,
            .Klasse = "500", .BestandesKonto = "1400", .Bilanzwert = bilanzwert, .BilanzierungPer = "01.07.2024", .Anschaffungsdatum = "01.07.2024"}
    End Function

    <Fact>
    Public Sub AssetMasterData()
        Dim cs = TestDb.NewDb(InvTables)
        Assert.Equal("", Klasse500(cs))
        ' Saving AN1 with the first flag True writes an AZ booking; AN2, saved with False, gets
        ' none.
        Assert.Equal("", Anlage("AN1", 10000).Save(True, False, "u", cs))
        Assert.Equal("", Anlage("AN2", 5000).Save(False, False, "u", cs))
        ' An empty asset number is rejected with the message "ID nicht definiert".
        Assert.Equal("ID nicht definiert", Anlage("", 1).Save(True, False, "u", cs))
        Dim dt = Rows(cs, "SELECT ID, ZNR, SALDO FROM Inventar ORDER BY ID")
        Assert.Equal(2, dt.Rows.Count)
        ' The sub-number 0 is stored three digits wide as 000.
        Assert.Equal("000", dt.Rows(0)("ZNR"))
        Dim az = Rows(cs, "SELECT ANLAGE, KONTO, HKTO, BETRAG FROM InventarBuch WHERE TYP='AZ'")
        Assert.Equal(1, az.Rows.Count)
        Assert.Equal("AN1", az.Rows(0)("ANLAGE"))
        Assert.Equal("1400", az.Rows(0)("KONTO"))
        Assert.Equal("1409", az.Rows(0)("HKTO"))
        ' The AZ booking debits the stock account 1400 and credits the class's value-adjustment
        ' account 1409 with the full balance.
        Assert.Equal(10000.0, CDbl(az.Rows(0)("BETRAG")))
        Dim items As New Inventar.Anlage.Items
        items.Read("AREAID='A1'", "ID", cs)
        Assert.Equal(2, items.List.Count)
        Dim a3 = Anlage("AN3", 1000) : a3.BilanzierungPer = "" : a3.Anschaffungsdatum = ""
        ' An asset without balance or purchase date can still be saved.
        Assert.Equal("", a3.Save(True, False, "u", cs))
    End Sub

    <Fact>
    Public Sub Valuation()
        Dim cs = TestDb.NewDb(InvTables)
        Ins(cs, "InventarBuch", "ID, TYP, ANLAGE, ZNR, AREAID, BETRAG, JAHR, BUCHDT, DATSORT", "'b1','AZ','AN1','000','A1',10000,'2024','01.07.2024','2024.07.01'")
        Ins(cs, "InventarBuch", "ID, TYP, ANLAGE, ZNR, AREAID, BETRAG, JAHR, BUCHDT, DATSORT", "'b2','AF','AN1','000','A1',1000,'2024','31.12.2024','2024.12.31'")
        Ins(cs, "InventarBuch", "ID, TYP, ANLAGE, ZNR, AREAID, BETRAG, JAHR, BUCHDT, DATSORT", "'b3','AF','AN1','000','A1',1000,'2025','31.12.2025','2025.12.31'")
        ' The book value up to 2024 is 10000 − 1000 = 9000. An empty year takes every year, so the
        ' 2025 depreciation also counts and gives 8000.
        Assert.Equal(9000.0, Inventar.Anlage.Buchwert("AN1", "000", False, "2024", False, "A1", cs))
        Assert.Equal(8000.0, Inventar.Anlage.Buchwert("AN1", "000", False, "", False, "A1", cs))
        Assert.Equal(1000.0, Inventar.Anlage.Abschreibungen("AN1", "000", "2024", False, False, "A1", cs))
        ' An asset with no bookings has a book value of 0.
        Assert.Equal(0.0, Inventar.Anlage.Buchwert("AN9", "000", False, "2024", False, "A1", cs))
    End Sub

    <Fact>
    Public Sub YearlyDepreciation()
        Dim cs = TestDb.NewDb(InvTables)
        Assert.Equal("", Klasse500(cs))
        ' The Stamm row maps the calculatory account 3301 to the finance account 3901.
        Ins(cs, "Stamm", "TYP, ID, BEZ, FIBUKTO, GULTIGVON, GULTIGBIS", "'Y','3301','Kalk. Abschreibungen','3901','-','-'")
        Assert.Equal("", Anlage("AN1", 10000).Save(True, False, "u", cs))
        Dim cb As New Inventar.Buchung.CreateBuchungen("A1", "u", cs)
        ' This values AN1 for the single year 2024.
        Assert.Equal("", cb.Execute("AN1", "000", 2024, 2024, 10000, 0, "1400", Inventar.Anlage.TYP.MitSaldoführung))
        Dim af = Rows(cs, "SELECT KONTO, HKTO, BETRAG, BUCHDT FROM InventarBuch WHERE TYP='AF'")
        Assert.Equal(1, af.Rows.Count)
        ' 10000 over 4 years gives 2500, debited to 3300 against the stock account 1400 and dated
        ' at year end.
        Assert.Equal(2500.0, CDbl(af.Rows(0)("BETRAG")))
        Assert.Equal("3300", af.Rows(0)("KONTO"))
        Assert.Equal("1400", af.Rows(0)("HKTO"))
        Assert.Equal("31.12.2024", af.Rows(0)("BUCHDT"))
        Dim ak = Rows(cs, "SELECT KONTO, HKTO, BETRAG FROM InventarBuch WHERE TYP='AK'")
        Assert.Equal(1, ak.Rows.Count)
        Assert.Equal(2500.0, CDbl(ak.Rows(0)("BETRAG")))
        Assert.Equal("3301", ak.Rows(0)("KONTO"))
        ' The calculatory booking uses 3301 and takes its counter account 3901 from Stamm.
        Assert.Equal("3901", ak.Rows(0)("HKTO"))
        ' An asset without balance keeping, or with a balance of 0, is refused with a message.
        Assert.Equal("Anlagen ohne Bestandesführung können nicht bewertet werden.", cb.Execute("AN1", "000", 2024, 2024, 10000, 0, "1400", Inventar.Anlage.TYP.OhneSaldoführung))
        Assert.Equal("Anlagen ohne Bilanzwert können nicht bewertet werden.", cb.Execute("AN1", "000", 2024, 2024, 0, 0, "1400", Inventar.Anlage.TYP.MitSaldoführung))
        ' A class without FIBU depreciation (AART 9) still gets its KORE interest.
        Dim k9 As New Inventar.Klasse.Item With {.AreaID = "A1", .KlasseID = "509", .Bezeichnung = "Ohne Abschreibung", .AbschreibungsMethode = "9",
            .NutzungsdauerHRM1 = 4, .NutzungsdauerHRM2 = 4, .KontoWertberichtigung = "1409", .KontoAbschreibung = "3300", .KontoKalkAbschreibung = "3301",
            .KontoKalkZinsen = "3302", .Zinssatz = 2, .Zinsmethode = 2, .Kategorie = "1400"}
        ' Class 509 has depreciation method 9, no depreciation, but an interest rate of 2 percent.
        Assert.Equal("", k9.Save("u", cs))
        Ins(cs, "Stamm", "TYP, ID, BEZ, FIBUKTO, GULTIGVON, GULTIGBIS", "'Y','3302','Kalk. Zinsen','3902','-','-'")
        Dim a2 = Anlage("AN2", 10000) : a2.Klasse = "509"
        Assert.Equal("", a2.Save(True, False, "u", cs))
        Assert.Equal("", cb.Execute("AN2", "000", 2024, 2024, 10000, 0, "1400", Inventar.Anlage.TYP.MitSaldoführung))
        ' Interest is 2 percent of 10000, so 200 is booked as ZI.
        Assert.Equal("200", Value(cs, "SELECT BETRAG FROM InventarBuch WHERE TYP='ZI' AND ANLAGE='AN2'"))
    End Sub

    <Fact>
    Public Sub EntriesAndHistory()
        Dim cs = TestDb.NewDb(InvTables)
        Dim h1 As New Inventar.History.Item With {.AreaID = "A1", .InventarNR = "AN1", .InventarZNR = "0", .Gruppe = "REP", .Datum = "03.03.2025", .Betrag = 500}
        Dim h2 As New Inventar.History.Item With {.AreaID = "A1", .InventarNR = "AN1", .InventarZNR = "0", .Gruppe = "REP", .Datum = "04.03.2025", .Betrag = 300}
        ' Each history entry is saved separately.
        Assert.Equal("", h1.Save("u", cs))
        Assert.Equal("", h2.Save("u", cs))
        ' An entry without a group is refused with the message "TYP Historybuchung nicht
        ' definiert.".
        Assert.Equal("TYP Historybuchung nicht definiert.", New Inventar.History.Item With {.AreaID = "A1", .InventarNR = "AN1", .InventarZNR = "0"}.Save("u", cs))
        Dim dt = Rows(cs, "SELECT ID, ZNR, JAHR FROM InventarHist ORDER BY DATSORT")
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal("000", dt.Rows(0)("ZNR"))
        ' ZNR is padded to 000 and JAHR is taken from the date.
        Assert.Equal("2025", dt.Rows(0)("JAHR"))
        Assert.Equal("", Inventar.History.Delete(dt.Rows(0)("ID").ToString, "A1", cs))
        ' After the delete one row is left, so the entry is removed, not flagged.
        Assert.Equal("1", Value(cs, "SELECT COUNT(LC) FROM InventarHist"))
        Dim b As New Inventar.Buchung.Item With {.AreaID = "A1", .BuchungsTYP = "AF", .InventarNR = "AN1", .InventarZNR = "000", .BuchungsDatum = "31.12.2024", .KontoSoll = "3300", .KontoHaben = "1400", .Betrag = 100}
        Assert.Equal("", b.Save("u", cs))
        Dim items As New Inventar.Buchung.Items
        items.Read("ANLAGE='AN1'", "", cs)
        Assert.Equal(1, items.ItemList.Count)
        ' The booking's ID comes from the item read back, and after the delete no booking rows
        ' remain.
        Assert.Equal("", Inventar.Buchung.Delete(items.ItemList(0).BuchungsID, "A1", cs))
        Assert.Equal("0", Value(cs, "SELECT COUNT(LC) FROM InventarBuch"))
    End Sub

    <Fact>
    Public Sub AssetClasses()
        Dim cs = TestDb.NewDb(InvTables)
        Assert.Equal("", Klasse500(cs))
        ' Copy returns its messages in an array, and the first element is empty on success.
        ' Copying again to the same target is refused.
        Assert.Equal("", Inventar.Klasse.Copy("500", "501", "u", "A1", cs)(0))
        Assert.Equal("Identifikation '501' ist bereits vorhanden.", Inventar.Klasse.Copy("500", "501", "u", "A1", cs)(0))
        ' The copy's name is the text that Bezeichnung returns for 501.
        Assert.Equal("Anklasseklasse (KOPIE).", Inventar.Klasse.Bezeichnung("501", "A1", cs))
        Dim t = Inventar.Klasse.ToTable("A1", cs)
        Assert.Equal(2, t.Rows.Count)
        Assert.Equal("", Inventar.Klasse.Delete("501", "A1", cs)(0))
        ' After the delete only class 500 is left.
        Assert.Equal(1, Inventar.Klasse.ToTable("A1", cs).Rows.Count)
    End Sub

    <Fact>
    Public Sub Hrm2AndRepair()
        ' Without an account, the function is taken from the class number and the flag: 503 gives
        ' 710 with True and 7200 with False, and an unknown class like 999 gives 090.
        Assert.Equal("710", Inventar.HRM2.ExtraktFunktionFromKonto("", "503", "", True, ""))
        Assert.Equal("7200", Inventar.HRM2.ExtraktFunktionFromKonto("", "503", "", False, ""))
        Assert.Equal("090", Inventar.HRM2.ExtraktFunktionFromKonto("", "999", "", True, ""))
        Dim cs = TestDb.NewDb(InvTables)
        Ins(cs, "InventarKlasse", "AREAID, ID, BEZ, AART, KATEGORIE", "'A1','500','Hochbauten','9',''")
        Ins(cs, "InventarKlasse", "AREAID, ID, BEZ, AART, KATEGORIE", "'A1','599','Sonstige','9',''")
        Ins(cs, "Stamm", "TYP, ID, BEZ, KATEGORIE, GULTIGVON, GULTIGBIS", "'Y','1404','Hochbauten VV','620.6150','-','-'")
        ' When Stamm has a KATEGORIE for the account, the part before the dot is used, so 620.6150
        ' gives 620.
        Assert.Equal("620", Inventar.HRM2.ExtraktFunktionFromKonto("1404", "503", "", True, cs))
        ' Validierung repairs the classes and returns a result with error text and an HTML report.
        Dim r = New Inventar.Validierung(cs).Start()
        Assert.Equal("", r.ErrorMessage)
        Assert.Equal("1400", Value(cs, "SELECT KATEGORIE FROM InventarKlasse WHERE ID='500'"))
        ' Class 500 gets the category 1400, while 599 stays empty. The HTML report names what was
        ' changed.
        Assert.Equal("", Value(cs, "SELECT KATEGORIE FROM InventarKlasse WHERE ID='599'"))
        Assert.True(r.HtmlBody.Contains("500 Hochbauten: Kategorie 1400"), r.HtmlBody)
    End Sub

    <Fact>
    Public Sub FibuEntries()
        Dim cs = TestDb.NewDb("FibuBuchung", "Stamm", "Adresse")
        ' Only b1 carries a VAT rate, 7.7, which has to come back on read.
        Dim b1 As New Finanzbuchhaltung.Buchung.Item With {.AreaID = "A1", .BuchungsTYP = "HB", .BuchungsDatum = "03.03.2025", .KontoSoll = "1000", .KontoHaben = "3000", .Betrag = 100, .MWST = 7.7}
        Dim b2 As New Finanzbuchhaltung.Buchung.Item With {.AreaID = "A1", .BuchungsTYP = "HB", .BuchungsDatum = "04.03.2025", .KontoSoll = "1000", .KontoHaben = "3000", .Betrag = 200}
        Assert.Equal("", b1.Save("u", cs))
        Assert.Equal("", b2.Save("u", cs))
        ' A booking without a credit account is refused with the message "GEGENKONTO FibuBeleg
        ' nicht definiert.".
        Assert.Equal("GEGENKONTO FibuBeleg nicht definiert.", New Finanzbuchhaltung.Buchung.Item With {.AreaID = "A1", .BuchungsTYP = "HB", .BuchungsDatum = "04.03.2025", .KontoSoll = "1000"}.Save("u", cs))
        Dim dt = Rows(cs, "SELECT BELEG, JAHR, MONAT FROM FibuBuchung ORDER BY BELEG")
        Assert.Equal(2, dt.Rows.Count)
        ' Document numbers are year-counter, and HB starts at 1001. MONAT is stored two digits
        ' wide.
        Assert.Equal("2025-1001", dt.Rows(0)("BELEG"))
        Assert.Equal("2025-1002", dt.Rows(1)("BELEG"))
        Assert.Equal("2025", dt.Rows(0)("JAHR"))
        Assert.Equal("03", dt.Rows(0)("MONAT"))
        ' The next HB number follows the two saved ones, while DE has its own range starting at
        ' 3001.
        Assert.Equal("2025-1003", Finanzbuchhaltung.Buchung.NewBelegNr("HB", "2025", "A1", cs))
        Assert.Equal("2025-3001", Finanzbuchhaltung.Buchung.NewBelegNr("DE", "2025", "A1", cs))
        Dim items As New Finanzbuchhaltung.Buchung.Items
        items.Read("FibuBuchung.AREAID='A1'", "FibuBuchung.BELEG", cs)
        Assert.Equal(2, items.items.Count)
        Assert.Equal(7.7, items.items(0).MWST)
        ' Cancelling sets LC to J on the booking with the first document number.
        Assert.Equal("", Finanzbuchhaltung.Buchung.Storniere(items.items(0).BuchungsID, "A1", cs)(0))
        Assert.Equal("J", Value(cs, "SELECT LC FROM FibuBuchung WHERE BELEG='2025-1001'"))
    End Sub

    <Fact>
    Public Sub CardFigures()
        Dim cs = TestDb.NewDb("cfCockpitData", "cfCockpitZeile", "MyInternCode", "Meldung")
        Dim k As New Controlling.Karten.Item With {.BuchJahr = "2024", .Controllingkarte = "Bau", .Indikator = "X", .WertSoll = 50}
        ' Values are set only for the months at index 1 (3) and index 3 (5).
        k.WertMonat(1) = 3 : k.WertMonat(3) = 5
        Assert.Equal("", k.Save(False, "u", cs))
        Dim k2 As New Controlling.Karten.Item With {.BuchJahr = "2024", .Controllingkarte = "Bau", .Indikator = "Y", .WertSoll = 10}
        Assert.Equal("", k2.Save(False, "u", cs))
        Assert.Equal("CINDIKATOR nicht definiert", New Controlling.Karten.Item With {.BuchJahr = "2024", .Controllingkarte = "Bau"}.Save(False, "u", cs))
        ' With False the result is (3 + 5) / 2 = 4, over the two months that have values. With
        ' True it is 8 / 12, spread over the whole year.
        Assert.Equal(4.0, Controlling.Karten.IstWert("Bau", "X", "2024", False, cs))
        Assert.Equal(8.0 / 12, Controlling.Karten.IstWert("Bau", "X", "2024", True, cs), 6)
        ' saving with the stored target keeps the record's ID
        Dim idX = Value(cs, "SELECT ID FROM cfCockpitData WHERE CINDIKATOR='X'")
        ' The item has no stored target of its own, yet the saved record keeps its ID.
        Assert.Equal("", New Controlling.Karten.Item With {.BuchJahr = "2024", .Controllingkarte = "Bau", .Indikator = "X"}.Save(True, "u", cs))
        Assert.Equal(idX, Value(cs, "SELECT ID FROM cfCockpitData WHERE CINDIKATOR='X'"))
        ' one row per Gemeinde: the average is taken over all rows
        For Each g In {"G1", "G2"}
            Dim kz As New Controlling.Karten.Item With {.BuchJahr = "2024", .Controllingkarte = "Bau", .Indikator = "Z", .Gemeinde = g}
            ' G1 gets 2 and G2 gets 4, so the average over both rows is 3.
            kz.WertMonat(0) = If(g = "G1", 2, 4)
            Assert.Equal("", kz.Save(False, "u", cs))
        Next
        Assert.Equal(3.0, Controlling.Karten.IstWert("Bau", "Z", "2024", False, cs))
        ' saving without Gemeinde leaves the one Gemeinde's row alone, also on a second save
        Dim kg As New Controlling.Karten.Item With {.BuchJahr = "2024", .Controllingkarte = "Bau", .Indikator = "W", .Gemeinde = "G1"}
        kg.WertMonat(0) = 7
        Assert.Equal("", kg.Save(False, "u", cs))
        For Each v In {1, 2}
            Dim kw As New Controlling.Karten.Item With {.BuchJahr = "2024", .Controllingkarte = "Bau", .Indikator = "W"}
            kw.WertMonat(0) = v
            ' Both saves without a Gemeinde update the same row, so the second value, 2, replaces
            ' 1.
            Assert.Equal("", kw.Save(False, "u", cs))
        Next
        ' Only two rows remain for W: the G1 row with 7 and the row without a Gemeinde with 2.
        Assert.Equal("2", Value(cs, "SELECT COUNT(LC) FROM cfCockpitData WHERE CINDIKATOR='W'"))
        Assert.Equal("7", Value(cs, "SELECT MONAT01 FROM cfCockpitData WHERE CINDIKATOR='W' AND GEMEINDE='G1'"))
        Assert.Equal("2", Value(cs, "SELECT MONAT01 FROM cfCockpitData WHERE CINDIKATOR='W' AND GEMEINDE IS NULL"))
        ' The copy takes the targets into 2025 and starts the actual values at 0.
        Assert.Equal("", Controlling.Karten.CopySollwerte("2024", "2025", cs))
        Dim dt = Rows(cs, "SELECT SOLL, IST FROM cfCockpitData WHERE JAHR='2025' AND CINDIKATOR='X'")
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal(50.0, CDbl(dt.Rows(0)("SOLL")))
        Assert.Equal(0.0, CDbl(dt.Rows(0)("IST")))
        ' A year that is not a number is refused.
        Assert.Equal("Kein gültiges Buchungsjahr.", Controlling.Karten.CopySollwerte("20x4", "2025", cs))
    End Sub

    <Fact>
    Public Sub CardLinesAndDefaultCards()
        Dim cs = TestDb.NewDb("cfCockpitData", "cfCockpitZeile", "MyInternCode", "Meldung")
        ' The default card also writes its name, Bau, as a QKARTE entry.
        Assert.Equal("", Controlling.Karten.AddDefaultKarteBauamt("u", cs)(0))
        Assert.Equal("Bau", Value(cs, "SELECT ID FROM MyInternCode WHERE GRUPPE='QKARTE'"))
        Dim z = Rows(cs, "SELECT ID FROM cfCockpitZeile WHERE CKARTE='Bau' ORDER BY ID")
        ' The six default lines are sorted by ID, from LG7c:2.1 to LG7c:2.6.3.
        Assert.Equal(6, z.Rows.Count)
        Assert.Equal("LG7c:2.1", z.Rows(0)("ID"))
        Assert.Equal("LG7c:2.6.3", z.Rows(5)("ID"))
        Assert.Equal("", Controlling.Karten.AddDefaultKarteArbeitsamt("u", cs)(0))
        ' The second default card adds exactly one QKARTE entry of its own.
        Assert.Equal("1", Value(cs, "SELECT COUNT(LC) FROM MyInternCode WHERE GRUPPE='QKARTE' AND ID='Arbeitsamt'"))
        Dim zi As New Controlling.Zeilen.Item With {.KarteID = "Bau", .ZeileID = "Z1", .Bezeichnung = "Neue Zeile"}
        Assert.Equal("", zi.Save("u", cs))
        Dim items As New Controlling.Zeilen.Items
        items.Read("CKARTE='Bau'", "ID", cs)
        ' The six default lines plus the new one make seven.
        Assert.Equal(7, items.List.Count)
        ' The rename returns its messages in an array and leaves exactly one row with the new ID.
        Assert.Equal("", Controlling.Zeilen.Rename("Z1", "Z2", cs)(0))
        Assert.Equal("1", Value(cs, "SELECT COUNT(LC) FROM cfCockpitZeile WHERE ID='Z2'"))
    End Sub

    <Fact>
    Public Sub InvoicePositions()
        Dim cs = TestDb.NewDb("Faktura", "Stamm", "MyInternCode", "Stunden")
        ' The fee's Stamm row points to the tax code T8, whose OPTION1 holds the rate 8.1.
        Ins(cs, "Stamm", "TYP, ID, BEREICH, BEZ, TAXID, GULTIGVON, GULTIGBIS", "'E','G1','VM','Gebühr','T8','-','-'")
        Ins(cs, "MyInternCode", "GRUPPE, ID, BEZ, OPTION1", "'TAXID','T8','MWST 8.1','8.1'")
        For i = 1 To 2
            Dim f As New Basis.Faktura.Item With {.TYP = "E", .Modul = "PEKO", .Bereich = "VM", .AuftragID = "24-1", .Konto = "G1", .Menge_IST = "1", .Ansatz_IST = "200", .Betrag_IST = "200"}
            ' Both lines are saved with the same data; each gets the next position number.
            Assert.Equal("", f.Save("u", cs))
        Next
        ' A line without a module is refused.
        Assert.Equal("ModulID nicht definiert", New Basis.Faktura.Item With {.TYP = "E"}.Save("u", cs))
        Dim dt = Rows(cs, "SELECT ID, POS, TAXID FROM Faktura ORDER BY POS")
        ' Positions are numbered four digits wide, and the tax code is copied from the fee.
        Assert.Equal("0001", dt.Rows(0)("POS"))
        Assert.Equal("0002", dt.Rows(1)("POS"))
        Assert.Equal("T8", dt.Rows(0)("TAXID"))
        Dim items As New Basis.Faktura.Items("PEKO")
        items.Read("", "", cs)
        Assert.Equal(2, items.List.Count)
        Dim tot = Basis.Faktura.GetTotal("PEKO", "24-1", "", cs)
        Assert.Equal(400.0, tot.Betrag)
        ' 8.1 percent of 400 gives a VAT of 32.4.
        Assert.Equal(32.4, tot.MWST, 2)
        Assert.Equal("", New Basis.Faktura.Item().Storniere(dt.Rows(1)("ID").ToString, cs))
        ' After cancelling line two, the total read with '-' as the third argument is 200. An
        ' order without lines gives 0.
        Assert.Equal(200.0, Basis.Faktura.GetTotal("PEKO", "24-1", "-", cs).Betrag)
        Assert.Equal(0.0, Basis.Faktura.GetTotal("PEKO", "24-9", "", cs).Betrag)
        ' hours booked on the fee's activity type (Stamm E G1 GRUPPE1 -> L1) in the case's area
        TestDb.Exec(cs, "UPDATE Stamm SET GRUPPE1='L1' WHERE ID='G1'")
        ' Hours count only if they are in the order's area VM and on the fee's activity type L1.
        Ins(cs, "Stunden", "ID, GENR, GEBEREICH, GEZNR, KONTO, MENGE, ANSATZ, VERBUCHT", "'s1','24-1','VM','00','L1',2,100,'J'")
        Ins(cs, "Stunden", "ID, GENR, GEBEREICH, GEZNR, KONTO, MENGE, ANSATZ, VERBUCHT", "'s2','24-1','VM','00','L1',1,0,'N'")
        Dim gl = Basis.Faktura.GetGebührenLeistungen("PEKO", "24-1", "00", "VM", "G1", 80, cs)
        Assert.Equal("", gl.Fehler)
        ' 2 + 1 = 3 hours. The billed amount is 2 × 100 = 200 from the row marked J, and the open
        ' 80 comes from the unbilled hour at the passed rate of 80, since its own rate is 0.
        Assert.Equal(3.0F, gl.Stunden)
        Assert.Equal(200.0F, gl.Betrag_Verrechnet)
        Assert.Equal(80.0F, gl.Betrag_Offen)
        ' An area that does not match gives an error.
        Assert.NotEqual("", Basis.Faktura.GetGebührenLeistungen("PEKO", "24-1", "00", "XX", "G1", 80, cs).Fehler)
    End Sub

    <Fact>
    Public Sub JournalAndInvoices()
        Dim cs = TestDb.NewDb("BuchRechnung", "Buchung", "FibuBuchung", "Adresse", "Stunden", "Faktura", "Stamm")
        ' The debtor's account 1100 ends up as the account of the finance booking.
        Ins(cs, "Adresse", "ID, BEZ1, NACHNAME, VORNAME, KONTO", "'A7','Muster AG','Muster','Hans','1100'")
        Dim r As New Basis.Rechnung.Item With {.ModulID = "RES", .RechnungsNr = "R1", .DebitorID = "A7", .Datum = "03.03.2025", .BetragLeistung = 100}
        ' The new invoice starts with STATUS 0.
        Assert.Equal("", r.Save("u", cs))
        ' An invoice without a debtor is refused.
        Assert.Equal("DEBITOR nicht definiert", New Basis.Rechnung.Item With {.ModulID = "RES", .RechnungsNr = "R2"}.Save("u", cs))
        Assert.Equal("0", Value(cs, "SELECT STATUS FROM BuchRechnung WHERE ID='R1'"))
        For Each id In {"b1", "b2"}
            Dim b As New Basis.Buchung.Item With {.ModulID = "RES", .BelegTYP = "LE", .BuchungsID = id, .Beleg = id, .KontoSoll = "K1", .KontoHaben = "3400",
                .BelegDatum = "03.03.2025", .Betrag = 50, .DebitorID = "A7", .RechnungsNr = "R1"}
            ' Two bookings of 50 each are linked to invoice R1.
            Assert.Equal("", b.Save("u", cs)(0))
        Next
        Assert.Equal("2", Value(cs, "SELECT COUNT(LC) FROM Buchung WHERE RECHNR='R1' AND HKTO='3400'"))
        ' The finance booking becomes type DE with the first DE number, 2025-3001, and the amount
        ' 100.
        Assert.Equal("", Basis.Rechnung.CreateFibuBuchung("", "R1", "03.03.2025", "Rg R1", "A1", "u", cs)(0))
        Dim fb = Rows(cs, "SELECT TYP, BELEG, KONTO, HKTO, BETRAG FROM FibuBuchung")
        Assert.Equal(1, fb.Rows.Count)
        Assert.Equal("DE", fb.Rows(0)("TYP"))
        Assert.Equal("2025-3001", fb.Rows(0)("BELEG"))
        Assert.Equal("1100", fb.Rows(0)("KONTO"))
        Assert.Equal(100.0, CDbl(fb.Rows(0)("BETRAG")))
        ' SetStatus then sets the invoice to 5.
        Assert.Equal("", Basis.Rechnung.SetStatus("RES", "R1", "", cs))
        Assert.Equal("5", Value(cs, "SELECT STATUS FROM BuchRechnung WHERE ID='R1'"))
        ' Only R1 exists at this point, so the debtor has one invoice.
        Assert.Equal(1, Basis.Rechnung.GetRechnungen("A7", cs).Count)
        ' a newer invoice whose number contains R1 is not taken for R1
        Assert.Equal("", New Basis.Rechnung.Item With {.ModulID = "RES", .RechnungsNr = "R10", .DebitorID = "A7", .Datum = "04.03.2025", .BetragLeistung = 7}.Save("u", cs))
        ' R10 is newer and its number contains R1, yet the header for R1 is still R1's own.
        Assert.Equal("R1", Basis.Rechnung.GetHeaderInfo("RES", "R1", cs).RechnungsNr)
    End Sub

End Class
