' Tests of the Sozialhilfe, Fall, Akte and Verfahren jobs against the SQL Server stand-in.
Imports gecko.Lib
Imports SH = gecko.Lib.Sozialhilfe

''' <summary>
''' Each test builds its own fresh database with TestDb.NewDb and seeds only the tables it touches.
''' Rows from one test are therefore never seen by another, and a test that needs an extra table
''' must list it when the database is created.
''' </summary>
Public Class SozialhilfeTests
    Private Const U As String = "u"
    ''' <summary>
    ''' The same constant is written into the AREAID column of staged import rows and passed to
    ''' every payment query. A query run with a different value, such as "A2", finds no payment at
    ''' all, so calls within one test must keep this value.
    ''' </summary>
    Private Const A As String = "A1"

    ' ---------- test data ----------

    ''' <summary>The first row of a query, its values joined by "|".</summary>
    Private Shared Function Scalar(cs As String, sql As String) As String
        ' Only the first returned row is read. Every query passed in is written to produce a
        ' single row or a single aggregate value.
        Dim dr = gecko.Lib.Data.Db.GetDataRow(sql, cs, gecko.Lib.Data.Db.ConnectionType.Missing)
        ' DBNull is mapped to "", so a SQL NULL and an empty string compare equal in the
        ' assertions. Columns cleared by the library hold "-" instead, and that marker does show
        ' up in the joined text.
        Return String.Join("|", dr.ItemArray.Select(Function(v) If(IsDBNull(v), "", v.ToString())))
    End Function

    Private Shared Function Count(cs As String, table As String, Optional where As String = "1=1") As Integer
        ' The default filter "1=1" counts every row, including rows flagged LC='J'. A test that
        ' wants only live rows has to add an LC condition to the where argument itself.
        Return CInt(Scalar(cs, "SELECT COUNT(*) FROM " & table & " WHERE " & where))
    End Function

    ''' <summary>Persons ADR1–ADR3 and the open WSH cases 2024-0001 and 2024-0002 (ZNR 00).</summary>
    Private Shared Function SozialDb(ParamArray more() As String) As String
        ' This is the base table set for the social-aid tests. Callers append extra tables through
        ' the ParamArray, as AbschlussDb does for the close and reopen tests.
        Dim t As New List(Of String) From {"sh_Dossier", "sh_Personen", "sh_Einkommen", "sh_Bedarf", "sh_Massnahme",
            "sh_v_branche", "v_land", "Adresse", "AdrGruppe", "Pendenz", "PendenzAdr", "FibuBuchung", "sh_FibuImport"}
        t.AddRange(more)
        Dim cs = TestDb.NewDb(t.ToArray())
        ' Each entry holds ID, surname, first name, birth date and debtor number, separated by
        ' "|". ADR3 has an empty birth date on purpose, so that HasGeburtsdatum can be tested as
        ' false.
        For Each p In {"ADR1|Muster|Anna|12.05.1980|D-100", "ADR2|Muster|Ben|03.02.2010|D-200", "ADR3|Muster|Cleo||D-300"}
            Dim f = p.Split("|"c)
            ' BEZ1 is built as "first-name surname". An empty birth-date field becomes SQL NULL
            ' rather than an empty string.
            TestDb.Exec(cs, "INSERT INTO Adresse (ID,NACHNAME,VORNAME,BEZ1,GEBDATUM,DEBITOR,LC) VALUES ('" & f(0) & "','" & f(1) & "','" & f(2) & "','" & f(2) & " " & f(1) & "'," & If(f(3) = "", "NULL", "'" & f(3) & "'") & ",'" & f(4) & "','N')")
        Next
        For Each id In {"2024-0001", "2024-0002"}
            ' Both cases are inserted open (STATUS 'N') with ZNR '00'. The Dossier helper and the
            ' close tests address them by exactly these keys.
            TestDb.Exec(cs, "INSERT INTO Pendenz (BEREICH,ID,ZNR,BEZ,STATUS,DATUM1,LC) VALUES ('WSH','" & id & "','00','Fall " & id & "','N','01.01.2024','N')")
        Next
        Return cs
    End Function

    Private Shared Function Params() As Karteien.Mandant.CurrentParameter
        Dim p As New Karteien.Mandant.CurrentParameter()
        ' The assertions show how this code is used: "261/5" is split at the "/" into GEMEINDE_ID
        ' 261 and SLT_ID 5 when a dossier is added. A code without "/" makes Add write nothing.
        p.PekoSH_Institutionscode1 = "261/5"
        Return p
    End Function

    ''' <summary>Adds the WSH dossier of case 2024-000n (applicant ADR1) and returns its ID.</summary>
    Private Shared Function Dossier(cs As String, Optional n As Integer = 1, Optional jahr As String = "2024") As String
        ' The dossier ID is chosen by the test and handed to Add, so the caller knows the key
        ' without querying for it afterwards.
        Dim id = Guid.NewGuid().ToString()
        ' The case ID is "2024-000" followed by n, so n=1 gives "2024-0001" and n=2 gives
        ' "2024-0002". Only n from 1 to 9 match the seeded cases. An empty return value means Add
        ' succeeded.
        Assert.Equal("", SH.Dossier.Add(jahr, "WSH", "2024-000" & n, "00", "ADR1", id, Params(), U, cs))
        Return id
    End Function

    ' ---------- lookup cards ----------

    <Fact>
    Public Sub Karteien_SaveFindDelete()
        Dim cs = TestDb.NewDb("sh_v_branche", "sh_v_beruf", "sh_v_sozialleistungstraeger", "sh_Personen", "sh_Dossier")
        Assert.Equal("", New SH.Karteien.Branche.Item With {.BrancheID = "01", .Name = "Landwirtschaft"}.Save(False, U, cs))
        Assert.Equal("", New SH.Karteien.Branche.Item With {.BrancheID = "02", .Name = "Industrie"}.Save(False, U, cs))
        ' An item without an ID is refused with a message instead of being saved, so the table
        ' keeps only rows that carry a key.
        Assert.Equal("ID nicht definiert.", New SH.Karteien.Branche.Item With {.Name = "x"}.Save(False, U, cs))
        Assert.Equal("Landwirtschaft", SH.Karteien.Branche.Bezeichnung("01", cs))
        Assert.Equal(2, SH.Karteien.Branche.LoadData(cs).Rows.Count)
        Assert.Equal("", New SH.Karteien.Beruf.Item With {.BerufID = "B1", .GeschlechtCd = "W", .Name = "Bäuerin"}.Save(False, U, cs))
        Assert.Equal("Bäuerin", SH.Karteien.Beruf.Bezeichnung("B1", "W", cs))
        Assert.Equal("", New SH.Karteien.Sozialleistungsträger.Item With {.SltID = 5, .Name = "Sozialdienst"}.Save(False, U, cs))
        Assert.Equal("Sozialdienst", SH.Karteien.Sozialleistungsträger.Bezeichnung(5, cs))

        ' This person row references branch 01. The reference is what blocks the first delete
        ' below.
        TestDb.Exec(cs, "INSERT INTO sh_Personen (ID,ADRESSID,PERSON_TYP,BRANCHE,LC) VALUES ('D','ADR1','AP','01','N')")
        ' Basis.Delete returns a two-element array. Element 0 holds the message when the delete is
        ' refused, and both elements are "" on success.
        Dim rc = SH.Karteien.Basis.Delete("sh_v_branche", "01", cs)
        Assert.StartsWith("Bei Eintrag 01 sind Referenzen vorhanden", rc(0))
        Assert.Equal({"", ""}, SH.Karteien.Basis.Delete("sh_v_branche", "02", cs))
        ' Once branch 02 is deleted, looking it up returns "", not an error. The referenced branch
        ' 01 is left unchanged.
        Assert.Equal("", SH.Karteien.Branche.Bezeichnung("02", cs))
        Assert.Equal("Landwirtschaft", SH.Karteien.Branche.Bezeichnung("01", cs))
    End Sub

    ' ---------- dossier ----------

    <Fact>
    Public Sub Dossier_AddReadListDelete()
        Dim cs = SozialDb()
        ' a child recorded on case 2 joins its support unit when the dossier is added
        TestDb.Exec(cs, "INSERT INTO PendenzAdr (BEREICH,FALLID,ZNR,ID,TYP,LC) VALUES ('WSH','2024-0002','00','ADR2','K','N')")
        ' Dossier numbers are handed out in the order dossiers are added, so d1 gets 1 and d2 gets
        ' 2.
        Dim d1 = Dossier(cs, 1), d2 = Dossier(cs, 2)
        ' The child listed on case 2 is copied into the new dossier as support-unit member number
        ' 1 with relationship code 3. Person.Add gives the same code 3 for type "K".
        Assert.Equal("ADR2|1|3", Scalar(cs, "SELECT ADRESSID, PERSON_NR, VERWANDTSCHAFTSGRAD FROM sh_Personen WHERE ID='" & d2 & "' AND PERSON_TYP='UE'"))
        Assert.Equal("1", Scalar(cs, "SELECT DOSSIERNR FROM sh_Dossier WHERE ID='" & d1 & "'"))
        Assert.Equal("2", Scalar(cs, "SELECT DOSSIERNR FROM sh_Dossier WHERE ID='" & d2 & "'"))
        ' GEMEINDE_ID 261 and SLT_ID 5 come from the mandate code "261/5". LEISTUNGSART,
        ' ANTRAGSART and B_BER_SKOS_2005 all start at 1.
        Assert.Equal("261|5|1|1|1", Scalar(cs, "SELECT GEMEINDE_ID, SLT_ID, LEISTUNGSART, ANTRAGSART, B_BER_SKOS_2005 FROM sh_Dossier WHERE ID='" & d1 & "'"))
        ' A dossier can be fetched by case key (area, case ID, ZNR) or, further down, by its own
        ' ID. Both lookups lead to the same row.
        Dim it = SH.Dossier.GetItem("WSH", "2024-0001", "00", cs)
        Assert.Equal(d1, it.DossierID)
        Assert.Equal("ADR1", it.AP.PersonID)
        Assert.True(it.AP.HasGeburtsdatum)
        Assert.Equal(#5/12/1980#, it.AP.Geburtsdatum)
        ' an applicant without basic health insurance is saved as 0 and reads back as uninsured
        it.KK_Grundversichert = False
        Assert.Equal("", it.Save(U, cs))
        Assert.False(SH.Dossier.GetItem(d1, cs).KK_Grundversichert)
        Assert.Equal(d2, SH.Dossier.GetItem(d2, cs).DossierID)
        Dim items As New SH.Dossier.Items
        ' The empty filter reads every dossier. The second argument is the sort column.
        items.Read("", "sh_Dossier.FALLID", cs)
        Assert.Equal(2, items.List.Count)
        ' a mandate code without "/" adds nothing
        Dim p As New Karteien.Mandant.CurrentParameter() With {.PekoSH_Institutionscode1 = "261"}
        ' Add returns "" here even though it inserts nothing. Success must be checked by counting
        ' rows, not by the return value.
        Assert.Equal("", SH.Dossier.Add("2024", "WSH", "2024-0002", "00", "ADR1", "", p, U, cs))
        Assert.Equal(2, Count(cs, "sh_Dossier"))
        Call Params()   ' the mandate code is shared state: put it back
        ' Deleting a dossier also removes its person rows. The dossier lookup then returns
        ' Nothing, and the sh_Personen count for that ID drops to 0.
        Assert.Equal({"", ""}, SH.Dossier.Delete(d2, A, cs))
        Assert.Null(SH.Dossier.GetItem(d2, cs))
        Assert.Equal(0, Count(cs, "sh_Personen", "ID='" & d2 & "'"))
    End Sub

    ' ---------- year change ----------

    <Fact>
    Public Sub Dossier_Vortragen()
        Dim cs = SozialDb()
        Dim d1 = Dossier(cs, 1), d2 = Dossier(cs, 2)
        TestDb.Exec(cs, "INSERT INTO sh_Bedarf (ID,DOSSIERNR,VERSION,GRUPPE,BEDARFSART_ID,BETRAG,LC) VALUES ('" & d1 & "',1,2024,'1','13',986,'N')")
        ' Both dossiers of the old year get a copy for the new year, so the table grows from 2 to
        ' 4 rows. Each copy has a new ID.
        Assert.Equal("", SH.Dossier.Vortragen("2025", "", A, cs))
        Assert.Equal(4, Count(cs, "sh_Dossier"))
        Dim n = SH.Dossier.DossierID_Stichtag("WSH", "2024-0001", "00", "2025", cs)
        Assert.NotEqual(d1, n)
        Assert.Equal("2025", Scalar(cs, "SELECT VERSION FROM sh_Dossier WHERE ID='" & n & "'"))
        ' The needs row is copied with VERSION set to the new year. The applicant row is copied
        ' under the new dossier ID as well.
        Assert.Equal(1, Count(cs, "sh_Bedarf", "ID='" & n & "' AND VERSION=2025"))
        Assert.Equal(1, Count(cs, "sh_Personen", "ID='" & n & "' AND PERSON_TYP='AP'"))
        ' The first argument is the dossier number. Dossier 1 now has a version for 2025, so
        ' HatStichtag is true.
        Assert.True(SH.Dossier.HatStichtag("1", "2025", cs))
        ' Running the year change again adds nothing: the count stays at 4, so one carry-forward
        ' per dossier and year is kept.
        Assert.Equal("", SH.Dossier.Vortragen("2025", "", A, cs))
        Assert.Equal(4, Count(cs, "sh_Dossier"))
    End Sub

    <Fact>
    Public Sub Vortragen_RulesForClosedAndOneOffDossiers()
        Dim cs = SozialDb()
        Dim d1 = Dossier(cs, 1), d2 = Dossier(cs, 2)
        ' case 1 closed in March of the new year: carried; case 2 a one-off payment (Leistungsart 3): not carried
        TestDb.Exec(cs, "UPDATE Pendenz SET DATUM2='15.03.2025', STATUS='J' WHERE ID='2024-0001'")
        TestDb.Exec(cs, "UPDATE sh_Dossier SET LEISTUNGSART='3' WHERE ID='" & d2 & "'")
        Assert.Equal("", SH.Dossier.Vortragen("2025", "", A, cs))
        ' DossierID_Stichtag returns "" when a case has no dossier for the given year. The two
        ' assertions rely on that to tell a carried case from one that was not carried.
        Assert.NotEqual("", SH.Dossier.DossierID_Stichtag("WSH", "2024-0001", "00", "2025", cs))
        Assert.Equal("", SH.Dossier.DossierID_Stichtag("WSH", "2024-0002", "00", "2025", cs))
    End Sub

    ' ---------- close / reopen ----------

    Private Shared Function AbschlussDb() As String
        ' Closing a case needs a header row for its area and a closing step. Both rows carry '09'.
        ' Without a header for an area, Abschliessen fails, as the ALBV case below shows.
        Dim cs = SozialDb("HEADERPEN", "KPunkt", "PendenzPos")
        TestDb.Exec(cs, "INSERT INTO HEADERPEN (BEREICH,HEAD_FOLGE2,IDFORMAT,LC) VALUES ('WSH','09','YYYY-####','N')")
        TestDb.Exec(cs, "INSERT INTO KPunkt (MODUL,BEREICH,ID,FOLGE,BEZ,LC) VALUES ('PEKO','WSH','ABS','09','Abschluss','N')")
        Return cs
    End Function

    <Fact>
    Public Sub Dossier_AbschliessenReaktivieren()
        Dim cs = AbschlussDb()
        Dim d = Dossier(cs)
        Dim req As New SH.Dossier.AbschliessenRequest With {.DossierID = d, .FallBereichID = "WSH", .FallID = "2024-0001", .FallZNR = "00",
            .DatumAbschluss = "30.06.2024", .Beendigungsgrund = "1", .LetzteZahlungAm = "2023-12-31"}
        ' Abschliessen returns a two-element array, and both elements are "" on success. One call
        ' writes the dossier, the applicant row, the case row and a new PendenzPos step.
        Assert.Equal({"", ""}, SH.Dossier.Abschliessen(req, U, cs))
        Assert.Equal("30.06.2024", Scalar(cs, "SELECT DAT_ABGESCHLOSSEN FROM sh_Dossier WHERE ID='" & d & "'"))
        ' The normalised last-payment date is stored
        Assert.Equal("31.12.2023", Scalar(cs, "SELECT DAT_LETZTE_ZAHLUNG FROM sh_Personen WHERE ID='" & d & "'"))
        ' Closing sets the case end date DATUM2 and switches STATUS from 'N' to 'J'.
        Assert.Equal("30.06.2024|J", Scalar(cs, "SELECT DATUM2, STATUS FROM Pendenz WHERE ID='2024-0001'"))
        Assert.Equal("ABS|30.06.2024", Scalar(cs, "SELECT ID, DATUM FROM PendenzPos WHERE FALLID='2024-0001'"))
        Assert.True(SH.Dossier.IstAbgeschlossen(d, cs))

        ' Reopening puts STATUS back to 'N' and clears DATUM2 and the last-payment date to "-"
        ' rather than NULL. The closing step row is flagged LC='J' instead of being removed, which
        ' is why the count filters on LC<>'J'.
        Assert.Equal("", SH.Dossier.Reaktivieren("2024-0001", "00", "WSH", True, cs))
        Assert.Equal("N|-", Scalar(cs, "SELECT STATUS, DATUM2 FROM Pendenz WHERE ID='2024-0001'"))
        Assert.Equal("-", Scalar(cs, "SELECT DAT_LETZTE_ZAHLUNG FROM sh_Personen WHERE ID='" & d & "'"))
        Assert.Equal(0, Count(cs, "PendenzPos", "FALLID='2024-0001' AND LC<>'J'"))
    End Sub

    <Fact>
    Public Sub Abschliessen_RejectsBadInput()
        Dim cs = AbschlussDb()
        Dim d = Dossier(cs)
        Dim req As New SH.Dossier.AbschliessenRequest With {.DossierID = d, .FallBereichID = "WSH", .FallID = "2024-0001", .FallZNR = "00",
            .DatumAbschluss = "kein Datum", .Beendigungsgrund = "1", .LetzteZahlungAm = ""}
        ' An unreadable closing date aborts the whole action. Element 0 of the result carries the
        ' message.
        Assert.Equal("Abschlussdatum nicht korrekt. Aktion abgebrochen.", SH.Dossier.Abschliessen(req, U, cs)(0))
        req.DatumAbschluss = "30.06.2024" : req.FallBereichID = "ALBV"
        ' The ALBV area has no HEADERPEN row in this database, so the request is refused before
        ' anything is written.
        Assert.StartsWith("Header zu Bereich 'ALBV'", SH.Dossier.Abschliessen(req, U, cs)(0))
        req.FallBereichID = "WSH" : req.LetzteZahlungAm = "nie"
        ' An unreadable last-payment date does not stop the close. The column is simply left
        ' empty, which Scalar reports as "".
        Assert.Equal({"", ""}, SH.Dossier.Abschliessen(req, U, cs))
        Assert.Equal("", Scalar(cs, "SELECT DAT_LETZTE_ZAHLUNG FROM sh_Personen WHERE ID='" & d & "'"))
    End Sub

    <Fact>
    Public Sub Wiederaufnahme_CopiesDossierIntoNewZnr()
        Dim cs = AbschlussDb()
        Dim d = Dossier(cs)
        ' Taking up a case again creates a new case row with ZNR '01' next to the closed '00'. The
        ' dossier is copied into that new ZNR.
        Dim r = SH.Dossier.Wiederaufnahme("WSH", "2024-0001", "00", False, U, cs)
        Assert.Equal("", r.ErrMessage)
        Assert.Equal(1, Count(cs, "Pendenz", "ID='2024-0001' AND ZNR='01'"))
        ' DossierID returns an array, and element 0 is the dossier ID.
        Dim n = SH.Dossier.DossierID("WSH", "2024-0001", "01", cs)(0)
        Assert.NotEqual("", n)
        ' The copy starts with ANTRAGSART 2 and FRUEHER_UNTERSTUETZT 1, takes the current calendar
        ' year as VERSION, and has DAT_ABGESCHLOSSEN cleared to "-". The expected value is built
        ' from Date.Today, so it follows the run date.
        Assert.Equal("2|1|" & Date.Today.Year & "|-", Scalar(cs, "SELECT ANTRAGSART, FRUEHER_UNTERSTUETZT, VERSION, DAT_ABGESCHLOSSEN FROM sh_Dossier WHERE ID='" & n & "'"))
        ' The applicant is copied together with the dossier.
        Assert.Equal("ADR1", SH.Person.AntragstellendePerson(n, cs))
        ' Case 2024-0009 has no dossier, so there is nothing to copy and ErrMessage explains the
        ' refusal.
        Assert.StartsWith("Zuletzt verwendete Dossier-Nr", SH.Dossier.Wiederaufnahme("WSH", "2024-0009", "00", False, U, cs).ErrMessage)
    End Sub

    ' ---------- code lists ----------

    <Fact>
    Public Sub CodeListsAndRules()
        ' WSH offers five kinds of benefit and ALBV offers one.
        Assert.Equal(5, SH.Dossier.LoadLeistungsarten("WSH").Count)
        Assert.Equal(1, SH.Dossier.LoadLeistungsarten("ALBV").Count)
        Assert.Equal(SH.Dossier.FilterMix.ALBV, SH.Dossier.GetFilterMix("ALBV", ""))
        ' For WSH the benefit code selects the filter set: "23" gives MUBE, "5" gives the reduced
        ' set without a budget, and "1" gives the complete set. ALBV maps to its own set whatever
        ' the code.
        Assert.Equal(SH.Dossier.FilterMix.MUBE, SH.Dossier.GetFilterMix("WSH", "23"))
        Assert.Equal(SH.Dossier.FilterMix.wsh_ReduziertOhneBudget, SH.Dossier.GetFilterMix("WSH", "5"))
        Assert.Equal(SH.Dossier.FilterMix.wsh_Vollständig, SH.Dossier.GetFilterMix("WSH", "1"))
        ' An unknown code such as "x" falls back to 1.
        Assert.Equal(1, SH.Dossier.Leistungstyp("x"))
        Assert.Equal("Finanzen", SH.Massnahmen.GetFachstelleGroup("16"))
        ' Measure "16" belongs to the Finanzen group. An unknown ID gives "" rather than an error.
        Assert.Equal("", SH.Massnahmen.GetFachstelleGroup("999"))
        ' 2024 − 1980 = 44. The age comes out as 44 even though the birthday falls on the last day
        ' of the year.
        Assert.Equal(44, SH.Person.AlterJahre("2024", #12/31/1980#))
        ' A person born at the start of 2010 turns 14 in 2024. That is not "older than 14", so the
        ' result is false.
        Assert.False(SH.Person.IstÄlter14("2024", #1/1/2010#))
        Assert.True(SH.Person.IstErwerbstätig("20"))
        Assert.False(SH.Person.IstErwerbstätig("x"))
        ' The month abbreviation depends on the culture. Removing "." lets both "Mär." and "Mär"
        ' match.
        Assert.Equal("Mär 2024", SH.Allgemein.FormatBuchungsPeriode(#3/15/2024#).Replace(".", ""))
    End Sub

    ' ---------- persons ----------

    <Fact>
    Public Sub Person_AddCountSwapDelete()
        Dim cs = SozialDb()
        Dim d = Dossier(cs)
        ' ADR3 is recorded as ADR1's partner in the address groups.
        TestDb.Exec(cs, "INSERT INTO AdrGruppe (ADRESSE_ID,ID,GRUPPE,LC) VALUES ('ADR1','ADR3','Lebenspartner','N')")
        Assert.Equal({"", ""}, SH.Person.Add(d, "ADR2", "UE", "K", U, cs))
        ' ADR2 is added with "K" and ADR3 with "G". They get person numbers 1 and 2 and
        ' relationship codes 3 and 2, as the next assertions check.
        Assert.Equal({"", ""}, SH.Person.Add(d, "ADR3", "UE", "G", U, cs))
        ' An unknown dossier ID is refused before any person row is written.
        Assert.Equal("Dossier konnte nicht ermittelt werden.", SH.Person.Add("nix", "ADR2", "UE", "K", U, cs)(0))
        ' Only UE rows are counted, so the applicant does not add to the 2.
        Assert.Equal(2, SH.Person.AnzahlPersonen(d, "UE", cs))
        Assert.Equal("1|3", Scalar(cs, "SELECT PERSON_NR, VERWANDTSCHAFTSGRAD FROM sh_Personen WHERE ADRESSID='ADR2'"))
        Assert.Equal("2|2", Scalar(cs, "SELECT PERSON_NR, VERWANDTSCHAFTSGRAD FROM sh_Personen WHERE ADRESSID='ADR3'"))
        Assert.True(SH.Person.IstEingetragen(d, "ADR3", cs))
        ' The person number 2 on the case key leads back to ADR3's address.
        Assert.Equal("ADR3", SH.Person.AdressID("WSH", "2024-0001", "00", 2, cs))

        ' moved in less than two full years ago, though two calendar years back
        TestDb.Exec(cs, "UPDATE Adresse SET IN_GEMEINDE_SEIT='" & Date.Today.AddYears(-2).AddDays(1).ToString("dd.MM.yyyy") & "' WHERE ID='ADR2'")
        Dim items As New SH.Person.Items
        ' The list comes back with the applicant first and then the members in person-number
        ' order. This test reads positions 0, 1 and 2 on that basis.
        items.Read("sh_Personen.ID='" & d & "'", "", cs)
        Assert.Equal(3, items.List.Count)
        Assert.False(items.List(1).WohnhaftInGemeinde2Jahre)
        Assert.Equal("AP", items.List(0).PersonTYP)
        Assert.False(items.List(2).HasGeburtsdatum)   ' ADR3 has no birth date
        ' ADR3 has no birth date, while ADR2's date from the seed data reads back unchanged.
        Assert.Equal(#2/3/2010#, items.List(1).Geburtsdatum)

        Assert.Equal({"", ""}, SH.Person.Delete(d, "ADR3", cs))
        Assert.Equal(1, SH.Person.AnzahlPersonen(d, "UE", cs))
        ' Swapping the applicant makes the one remaining member (ADR2) the applicant. The member
        ' count drops to 0, so the former applicant does not remain as a member.
        Assert.Equal("", SH.Person.Auswechseln(d, cs))
        Assert.Equal("ADR2", SH.Person.AntragstellendePerson(d, cs))
        Assert.Equal(0, SH.Person.AnzahlPersonen(d, "UE", cs))
        ' With no other person left, a second swap is refused.
        Assert.StartsWith("Antrag stellende oder anspruchsberechtigte Person", SH.Person.Auswechseln(d, cs))
    End Sub

    <Fact>
    Public Sub NextPersonenNr_FillsGap()
        Dim cs = SozialDb()
        Dim d = Dossier(cs)
        SH.Person.Add(d, "ADR2", "HH", "K", U, cs)
        SH.Person.Add(d, "ADR3", "HH", "K", U, cs)
        ' HH members hold numbers 1 and 2, so the next free number is 3.
        Assert.Equal(3, SH.Person.NextPersonenNr(d, "ADR9", "HH", cs))
        ' a row marked deleted still holds its number
        TestDb.Exec(cs, "UPDATE sh_Personen SET LC='J' WHERE ADRESSID='ADR3'")
        ' Deleted rows are flagged LC='J' and their number stays taken.
        Assert.Equal(3, SH.Person.NextPersonenNr(d, "ADR9", "HH", cs))
        TestDb.Exec(cs, "UPDATE sh_Personen SET LC='N' WHERE ADRESSID='ADR3'")
        TestDb.Exec(cs, "UPDATE sh_Personen SET PERSON_NR=3 WHERE ADRESSID='ADR3'")
        SH.Person.Delete(d, "ADR2", cs)
        ' ADR3 now holds 3 and ADR2 (number 2) was deleted, so the lowest free number, 2, is
        ' returned instead of 4.
        Assert.Equal(2, SH.Person.NextPersonenNr(d, "ADR9", "HH", cs))
        ' The applicant type does not get a running number and returns 0.
        Assert.Equal(0, SH.Person.NextPersonenNr(d, "ADR9", "AP", cs))
    End Sub

    ' ---------- payments ----------

    Private Shared Function Buchung(cs As String, d As String) As SH.Buchhaltung.Buchung
        ' The helper binds a posting object to case 2024-0001/00 and to the given dossier.
        ' CreateBuchung uses these properties for every booking it writes.
        Dim b As New SH.Buchhaltung.Buchung(A, U, cs)
        b.pFallBereichID = "WSH" : b.pFallID = "2024-0001" : b.pFallZNR = "00" : b.pDossierID = d
        Return b
    End Function

    <Fact>
    Public Sub CreateBuchung_PostsOnceAndMarksImport()
        Dim cs = SozialDb()
        Dim d = Dossier(cs)
        ' This is a staged import row for month 03 with VERBUCHT '0'. A matching booking is
        ' expected to flag it.
        TestDb.Exec(cs, "INSERT INTO sh_FibuImport (ID,DOSSIER_ID,ADRESSID,TYP,KONTO,JAHR,MONAT,VERBUCHT,AREAID,LC) VALUES ('I1','" & d & "','ADR1','SZ','3660.00','2024','03','0','A1','N')")
        Dim b = Buchung(cs, d)
        Assert.Equal("", b.CreateBuchung("SZ", "3660.00", "1041", "15.03.2024", 500, "Miete März", "ADR1", True))
        Assert.Equal("", b.CreateBuchung("SZ", "3660.00", "1041", "15.04.2024", 500, "Miete April", "ADR1", True))
        ' This call repeats the first booking with the same type, account, date, amount and text.
        ' It returns "" but writes no second row, so the table ends with 2 bookings.
        Assert.Equal("", b.CreateBuchung("SZ", "3660.00", "1041", "15.03.2024", 500, "Miete März", "ADR1", True))
        Assert.Equal(2, Count(cs, "FibuBuchung"))
        ' For type SZ, KONTO is the expense account and HKTO is the counter account. JAHR and
        ' MONAT are taken from the booking date.
        Assert.Equal("3660.00|1041|WSH|2024|03", Scalar(cs, "SELECT KONTO, HKTO, GEBEREICH, JAHR, MONAT FROM FibuBuchung WHERE BUCHDT='15.03.2024'"))
        Assert.Equal("1", Scalar(cs, "SELECT VERBUCHT FROM sh_FibuImport WHERE ID='I1'"))
        ' The import row for the same month is flagged VERBUCHT '1' and gets the new booking's ID
        ' in FIBU_ID. This links the staged row to the posted one.
        Assert.Equal(Scalar(cs, "SELECT ID FROM FibuBuchung WHERE BUCHDT='15.03.2024'"), Scalar(cs, "SELECT FIBU_ID FROM sh_FibuImport WHERE ID='I1'"))
        ' An empty counter account is refused.
        Assert.StartsWith("Es ist kein Gegenkonto", b.CreateBuchung("SZ", "3660.00", "", "15.05.2024", 1, "x", "ADR1", False))
        b.pDossierID = ""
        ' An empty dossier ID is refused.
        Assert.Equal("DOSSIER_ID nicht bekannt.", b.CreateBuchung("SZ", "3660.00", "1041", "15.05.2024", 1, "x", "ADR1", False))

        ' SR (refund) posts the other way round; SetNewDossierID moves all bookings
        b.pDossierID = d
        Assert.Equal("", b.CreateBuchung("SR", "4360.00", "1041", "20.04.2024", 80, "Rückzahlung", "ADR1", False))
        ' For type SR the accounts are swapped: KONTO holds the counter account 1041 and HKTO
        ' holds the expense account.
        Assert.Equal("1041|4360.00", Scalar(cs, "SELECT KONTO, HKTO FROM FibuBuchung WHERE TYP='SR'"))
        Assert.Equal("", SH.Buchhaltung.SetNewDossierID(d, "NEU", cs))
        ' All three bookings of the dossier move to the new ID.
        Assert.Equal(3, Count(cs, "FibuBuchung", "DOSSIER_ID='NEU'"))
    End Sub

    <Fact>
    Public Sub Zahlungen_MonthsLastAndTotals()
        Dim cs = SozialDb()
        Dim d = Dossier(cs)
        Dim b = Buchung(cs, d)
        b.CreateBuchung("SZ", "3660.00", "1041", "15.03.2024", 500, "März", "ADR1", False)
        b.CreateBuchung("SZ", "3660.00", "1041", "15.04.2024", 500, "April", "ADR1", False)
        Dim m = SH.Buchhaltung.GetMonatszahlungen("WSH", "2024-0001", "00", "ADR1", "2024", A, cs)
        ' The array is indexed by month with January at 0. January and February are 0, and March
        ' and April are 500 each.
        Assert.Equal({0.0, 0.0, 500.0, 500.0}, m.Take(4).ToArray())
        Assert.Equal("15.04.2024", SH.Buchhaltung.LetzteZahlungAm(d, A, cs))
        ' The last-payment date can be found either by dossier ID or by case key, and both give
        ' the April booking.
        Assert.Equal("15.04.2024", SH.Buchhaltung.LetzteZahlungAm("WSH", "2024-0001", "00", A, cs))
        ' 500 + 500 = 1000 for the year.
        Assert.Equal(1000.0, SH.Buchhaltung.GetZahlungenJahr(d, A, cs))
        Assert.True(SH.Buchhaltung.HatZahlungen(d, A, cs))
        Assert.True(SH.Buchhaltung.HatBuchung(d, "SZ", "3660.00", #3/15/2024#, A, cs))
        Dim l = SH.Person.GetLeistungen(d, "ADR1", "WSH", "2024-0001", "00", "2024", A, cs)
        ' GetLeistungen gets the year total and the first and last payment dates from the bookings
        ' just posted.
        Assert.Equal(1000.0, l.ZahlungenSeitJahresbeginnFibu)
        Assert.Equal(#3/15/2024#, l.DatumErsteZahlung)
        Assert.Equal(#4/15/2024#, l.DatumLetzteZahlungFibu)
        Assert.Equal("", SH.Person.UpdateLeistungen(d, "ADR1", 500, "15.03.2024", cs))
        ' Replace(".0|", "|") removes a trailing ".0" from the stored amount, so "500.0" and "500"
        ' compare equal.
        Assert.Equal("500|15.03.2024", Scalar(cs, "SELECT BETRAG_ZUGESPROCHEN, DAT_ERSTE_ZAHLUNG FROM sh_Personen WHERE ID='" & d & "'").Replace(".0|", "|"))
        ' a closed-looking dossier: last payment over 180 days ago
        Assert.True(SH.Dossier.CheckAbschluss(d, A, cs).SollteAbgeschlossenWerden)
        ' The same dossier looked up under another value of the last argument finds no payment and
        ' returns "".
        Assert.Equal("", SH.Buchhaltung.LetzteZahlungAm(d, "A2", cs))
    End Sub

    <Fact>
    Public Sub Vortrag_CopiesBookingsIntoNextYear()
        Dim cs = SozialDb("Stamm")
        ' The same case gets dossiers for two years. The carry-forward looks up the target year's
        ' dossier to write its bookings against.
        Dim d22 = Dossier(cs, 1, "2022"), d23 = Dossier(cs, 1, "2023")
        Dim b = Buchung(cs, d22)
        ' The leap day 29 February is chosen to test dates that do not exist in the target year.
        ' JAHR is then forced to 2022, so the booking counts as a 2022 booking.
        b.CreateBuchung("SZ", "3660.00", "1041", "29.02.2020", 100, "x", "ADR1", False)
        TestDb.Exec(cs, "UPDATE FibuBuchung SET JAHR='2022'")
        Dim v As New SH.Buchhaltung.Vortrag(U, A, cs)
        Assert.Equal("", v.Vortragen(2022, "2024-0001", "00", "WSH"))
        ' The copy gets the target year with the same day and month. 29 February does not exist in
        ' 2023, so it becomes 28 February. The copy carries the carry-forward text and the 2023
        ' dossier's ID.
        Assert.Equal("28.02.2023|Vortrag Buchung aus Jahr 2022|" & d23, Scalar(cs, "SELECT BUCHDT, BUCHTXT, DOSSIER_ID FROM FibuBuchung WHERE JAHR='2023'"))
        ' A target year that already has bookings is refused, so running the carry-forward twice
        ' cannot copy bookings twice.
        Assert.StartsWith("Für das Jahr 2023 sind schon Buchungen", v.Vortragen(2022, "2024-0001", "00", "WSH"))
        ' Carrying forward from last year is refused. The message names last year as the limit.
        Assert.Equal("Wähle ein Jahr vor " & (Date.Today.Year - 1) & ".", v.Vortragen(Date.Today.Year - 1, "2024-0001", "00", "WSH"))
    End Sub

    ' ---------- accounting setup ----------

    <Fact>
    Public Sub StandardDefinitionenAndCheck()
        Dim cs = TestDb.NewDb("Stamm", "MyInternCode", "FibuBuchung")
        ' With an empty Stamm table, CheckParameter reports no error.
        Dim r = SH.Allgemein.CheckParameter("", cs)
        Assert.Equal("", r.ErrMsg)
        ' Before any definitions exist, the payment account comes back as "3637".
        Assert.Equal("3637", SH.Buchhaltung.Kontierung("WSH", cs).Konto_Zahlung)
        ' Creating the standard definitions writes seven Stamm rows and code rows. After that, the
        ' WSH payment account is 3660.00 with counter account 1041.
        Assert.Equal("", SH.Buchhaltung.CreateStandardDefinitionen(U, cs))
        Assert.Equal(7, Count(cs, "Stamm"))
        Assert.True(Count(cs, "MyInternCode") > 0)
        Dim k = SH.Buchhaltung.Kontierung("WSH", cs)
        Assert.Equal("3660.00", k.Konto_Zahlung)
        Assert.Equal("1041", k.Gegenkonto)
        ' FIBUKTO on the expense account holds its counter account. Clearing it makes
        ' CheckParameter report the missing counter account for WSH.
        TestDb.Exec(cs, "UPDATE Stamm SET FIBUKTO='' WHERE ID='3660.00'")
        r = SH.Allgemein.CheckParameter("", cs)
        Assert.Equal("WSH: Es ist kein Gegenkonto zum Aufwandkonto bekannt.", r.ErrMsg)
    End Sub

    ' ---------- FIBU import staging ----------

    <Fact>
    Public Sub FibuImport_AddFindMark()
        Dim cs = SozialDb()
        Dim d = Dossier(cs)
        ' D-100 is ADR1's debtor number. The lookup finds the one 2024 WSH dossier of that person
        ' and returns its ID and address.
        Dim info = SH.Buchhaltung.GetDossierInfo("D-100", "2024", "WSH", cs)
        Assert.Equal(1, info.Records)
        Assert.Equal(d, info.DossierID)
        ' An unknown debtor gives Records = 0 instead of an error.
        Assert.Equal(0, SH.Buchhaltung.GetDossierInfo("D-999", "2024", "WSH", cs).Records)
        Dim fi As New SH.FibuImport(U, A, cs)
        Assert.Equal("", fi.AddBuchung(info, info.AdressID, "SZ", "3660.00", "KK-77", #3/15/2024#, 500, "Miete"))
        Assert.Equal("", fi.AddBuchung(info, info.AdressID, "SZ", "3660.00", "KK-77", #4/15/2024#, 500.5, "Miete"))
        ' A booking without a type is refused.
        Assert.Equal("TYP Buchung nicht definiert", fi.AddBuchung(info, info.AdressID, "", "3660.00", "KK-77", #4/15/2024#, 1, "x"))
        Assert.True(SH.FibuImport.HatBuchung(d, "SZ", "3660.00", #3/15/2024#, 500, A, cs))
        Assert.True(SH.FibuImport.HatBuchung(d, "SZ", "3660.00", #4/15/2024#, 500.5, A, cs))
        ' HatBuchung compares the amount exactly. 500.5 matches its own row, while 501 matches
        ' nothing.
        Assert.False(SH.FibuImport.HatBuchung(d, "SZ", "3660.00", #3/15/2024#, 501, A, cs))
        Dim items As New SH.FibuImport.Items
        ' Sorting by BUCHDT puts the March row first, so List(0) is the one flagged below.
        items.Read("DOSSIER_ID='" & d & "'", "BUCHDT", cs)
        Assert.Equal(2, items.List.Count)
        Assert.Equal("", SH.FibuImport.SetVerbucht1(items.List(0).BuchungsID, cs))
        ' Only the March row is flagged VERBUCHT '1'. The April row keeps its original value.
        Assert.Equal(1, Count(cs, "sh_FibuImport", "VERBUCHT='1' AND MONAT='03'"))
    End Sub

    ' ---------- income ----------

    Private Shared Function Einkommen(d As String, adr As String, id As String, betrag As Double, Optional gruppe As String = "EI") As SH.Einkommen.Item
        ' The helper fills the key fields of an income row for dossier number 1, version 2024 and
        ' person type UE. Group "EI" is the default.
        Return New SH.Einkommen.Item With {.DossierID = d, .DossierNr = "1", .VersionNr = "2024", .PersonID = adr, .PersonTYP = "UE",
            .Gruppe = gruppe, .EinkommenID = id, .Betrag = betrag}
    End Function

    <Fact>
    Public Sub Einkommen_SaveTotalsDelete()
        Dim cs = SozialDb()
        Dim d = Dossier(cs)
        Assert.Equal("", Einkommen(d, "ADR2", "1", 3000).Save(U, cs))
        Assert.Equal("", Einkommen(d, "ADR3", "1", 500).Save(U, cs))
        ' A row without an income ID is refused.
        Assert.Equal("ID EINKOMMEN nicht definiert", Einkommen(d, "ADR3", "", 1).Save(U, cs))
        ' Saving sets STATUS to '1'.
        Assert.Equal("1", Scalar(cs, "SELECT STATUS FROM sh_Einkommen WHERE ADRESSID='ADR2'"))
        ' The members' earned income adds up: 3000 + 500 = 3500. The total income is the same here
        ' because no other group is present.
        Assert.Equal(3500.0, SH.Einkommen.ErwerbseinkommenUE(d, cs))
        Assert.Equal(3500.0, SH.Einkommen.TotalEinnahmen(d, cs))
        Assert.Equal(1, SH.Einkommen.GetItems(d, "ADR2", "EI", cs).List.Count)
        ' Delete removes one person's rows of one group: ADR3's 500 is taken out and the total
        ' falls to 3000.
        Assert.Equal({"", ""}, SH.Einkommen.Delete(d, "ADR3", "EI", cs))
        Assert.Equal(3000.0, SH.Einkommen.TotalEinnahmen(d, cs))
    End Sub

    <Fact>
    Public Sub Einkommen_OptionsAndAllowanceRules()
        Dim cs = SozialDb()
        Dim d = Dossier(cs)
        Einkommen(d, "ADR2", "1", 3000).Save(U, cs)
        ' The allowance kinds are stored as the numeric value of the Integrationszulage enum,
        ' turned into a string.
        Einkommen(d, "ADR2", CStr(CInt(SH.Einkommen.Integrationszulage.MIZ)), 100, "ZE").Save(U, cs)
        Einkommen(d, "ADR2", CStr(CInt(SH.Einkommen.Integrationszulage.EFB)), 200, "ZE").Save(U, cs)
        ' The total of 2800 is 200 below the 3000 income, which matches the EFB row.
        ' TotalIntegrationsZulagen for MIZ reports only the 100 row.
        Assert.Equal(2800.0, SH.Einkommen.TotalEinnahmen(d, cs))
        Assert.Equal(100.0, SH.Einkommen.TotalIntegrationsZulagen(d, SH.Einkommen.Integrationszulage.MIZ, cs))
        ' code 7 (IV) writes the degree into the person's row
        TestDb.Exec(cs, "INSERT INTO sh_Personen (ID,ADRESSID,PERSON_TYP,LC) VALUES ('" & d & "','ADR2','UE','N')")
        Dim iv = Einkommen(d, "ADR2", "7", 900)
        iv.Invaliditätsgrad = "2"
        Assert.Equal("", iv.Save(U, cs))
        Assert.Equal("2", Scalar(cs, "SELECT INVALIDITAETSGRAD FROM sh_Personen WHERE ADRESSID='ADR2'"))
        Dim opt = Einkommen(d, "ADR2", "1", 0, "ZE")
        opt.Wohneigentum = True
        ' SaveOptionen writes flags such as home ownership into the dossier row itself, not into
        ' the income table.
        Assert.Equal("", opt.SaveOptionen(SH.Dossier.FilterMix.wsh_Vollständig, U, cs))
        Assert.Equal("1", Scalar(cs, "SELECT WOHNEIGENTUM FROM sh_Dossier WHERE ID='" & d & "'"))
    End Sub

    ' ---------- needs budget and measures ----------

    <Fact>
    Public Sub BedarfMassnahmen()
        Dim cs = SozialDb()
        Dim d = Dossier(cs)
        For Each p In {"13|986", "14|100", "17|50"}
            Dim f = p.Split("|"c)
            ' Three needs rows with art 13, 14 and 17 and amounts 986, 100 and 50 are saved under
            ' group 1.
            Assert.Equal("", New SH.Bedarf.Item With {.DossierID = d, .DossierNr = "1", .VersionNr = "2024", .Gruppe = "1", .BedarfsArtID = f(0), .Betrag = CDbl(f(1))}.Save(U, cs))
        Next
        ' A row without a needs type is refused.
        Assert.Equal("ID BEDARFSART nicht definiert", New SH.Bedarf.Item With {.DossierID = d, .DossierNr = "1", .VersionNr = "2024"}.Save(U, cs))
        Dim b = SH.Bedarf.GetItems(d, "1", cs)
        Assert.Equal(3, b.List.Count)
        ' The plain sum of the rows would be 986 + 100 + 50 = 1136. The gross need of 886 shows
        ' that the art code decides how each row counts.
        Assert.Equal(886.0, b.BruttoBedarf)
        ' Delete with only the dossier ID removes all of its needs rows.
        Assert.Equal({"", ""}, SH.Bedarf.Delete(d, cs))
        Assert.Equal(0, SH.Bedarf.GetItems(d, "1", cs).List.Count)

        ' Measure 16 is saved in the Finanzen group, which matches GetFachstelleGroup("16") above.
        Assert.Equal("", New SH.Massnahmen.Item With {.DossierID = d, .DossierNr = "1", .VersionNr = "2024", .Gruppe = "Finanzen", .MassnahmeID = "16"}.Save(U, cs))
        Assert.Equal(1, SH.Massnahmen.GetItems(d, "Finanzen", cs).Rows.Count)
        ' Deleting with an empty group is refused with a message. The empty group still works as
        ' "all groups" when reading, as the last line shows.
        Assert.Equal("Schlüsselwerte nicht bekannt.", SH.Massnahmen.Delete(d, "", cs)(0))
        Assert.Equal({"", ""}, SH.Massnahmen.Delete(d, "Finanzen", cs))
        Assert.Equal(0, SH.Massnahmen.GetItems(d, "", cs).Rows.Count)
    End Sub

    ' ---------- case documents ----------

    <Fact>
    Public Sub Dokumente_StoreFetchRetypeDelete()
        Dim cs = TestDb.NewDb("PendenzDok", "AdresseDok")
        ' The trailing "/" lets the file name be added to the path by plain string concatenation
        ' for DocUrl and WriteAllBytes.
        Dim dir = Path.Combine(Path.GetTempPath(), "shdok" & Guid.NewGuid().ToString("N")) & "/"
        Directory.CreateDirectory(dir)
        Dim ids As New List(Of String)
        For Each n In {"a.pdf", "b.pdf"}
            File.WriteAllBytes(dir & n, System.Text.Encoding.UTF8.GetBytes("%PDF " & n))
            Dim it As New Fall.Dokumente.Item("PEKO", "WSH", A) With {.FallID = "2024-0001", .FallZNR = "00", .DocGruppe = "Pläne", .DocTitel = n,
                .DocUrl = dir & n, .DocFilePath = dir, .DocFileName = n}
            ' With the first argument True, the file content is stored, and GetDokument later
            ' writes it back to a file whose text matches the original.
            Assert.Equal("", it.Save(True, U, cs))
            ids.Add(it.DocID)
        Next
        ' An item without a ZNR is refused with a message naming the missing field.
        Assert.Equal("Dokument: ZNR nicht definiert", New Fall.Dokumente.Item("PEKO", "WSH", A) With {.FallID = "2024-0001", .DocGruppe = "Pläne"}.Save(False, U, cs))
        ' An empty group returns the documents of all groups.
        Dim list = Fall.Dokumente.GetItems1("PEKO", "WSH", "2024-0001", "", cs)
        Assert.Equal(2, list.ItemList.Count)
        Dim got = Fall.Dokumente.GetDokument("PEKO", ids(1), cs)
        Assert.False(got.HasError)
        Assert.EndsWith(".pdf", got.FileName)
        Assert.Equal("%PDF b.pdf", File.ReadAllText(got.FileName))
        ' A document can be found by module, case, ZNR and file name, within an area.
        Assert.Equal(ids(0), Fall.Dokumente.DokumentenID("PEKO", "2024-0001", "00", "a.pdf", "WSH", A, cs))
        ' Changing the type moves the document to the other group, so the group-filtered read
        ' finds exactly one.
        Assert.Equal("", Fall.Dokumente.SetDokumentenTyp("PEKO", ids(0), "Publikationen", A, cs))
        Assert.Equal(1, Fall.Dokumente.GetItems1("PEKO", "WSH", "2024-0001", "Publikationen", cs).ItemList.Count)
        Dim cnt As New Fall.Dokumente.AbfrageItemsCount
        cnt.SetItems("PEKO", "WSH", A, cs)
        ' The counter is indexed by case ID and ZNR and holds the number of documents for each
        ' case.
        Assert.Equal(2, cnt("2024-0001", "00"))
        Assert.Equal("", Fall.Dokumente.Delete("PEKO", ids(0), "", cs))
        Assert.Equal(1, Fall.Dokumente.GetItems1("PEKO", "WSH", "2024-0001", "", cs).ItemList.Count)
    End Sub

    <Fact>
    Public Sub AbfrageItemsCount_AddressDocuments()
        Dim cs = TestDb.NewDb("AdresseDok")
        For Each n In {"a.txt", "b.txt"}
            ' For module "RES", FallID holds an address ID and the area is empty. Saving with
            ' False needs no file on disk.
            Assert.Equal("", New Fall.Dokumente.Item("RES", "", A) With {.FallID = "ADR1", .DocGruppe = "Brief", .DocFilePath = "/x/", .DocFileName = n}.Save(False, U, cs))
        Next
        Dim cnt As New Fall.Dokumente.AbfrageItemsCount
        cnt.SetItems("RES", "", A, cs)
        Assert.Equal(2, cnt("ADR1", ""))
        ' An address without documents gives 0 rather than an error.
        Assert.Equal(0, cnt("ADR2", ""))
    End Sub

    <Fact>
    Public Sub Registrieren_WindowsPath()
        Dim cs = TestDb.NewDb("PenDok")
        Dim dir = Path.Combine(Path.GetTempPath(), "shreg" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "plan.pdf"), "%PDF plan")
        ' The destination path is built with backslashes whatever the platform, and Registrieren
        ' still finds the file.
        Dim attr As New Fall.Dokumente.DokFileAttributes With {.FilePathAndNameDestination = dir.Replace("/", "\") & "\plan.pdf", .FileTitle = "Plan",
            .FileDatum = "", .DokumentenType = "Pläne", .ModulID = "BAKO", .FallKeyID = "2024-01", .FallKeyZNR = "00"}
        Assert.Equal("", Fall.Dokumente.Registrieren(attr, True, True, U, A, cs))
        ' Registering the same file a second time does not add a row, so PenDok keeps one entry.
        Assert.Equal("", Fall.Dokumente.Registrieren(attr, True, True, U, A, cs))
        Assert.Equal(1, Count(cs, "PenDok"))
        Dim id = Fall.Dokumente.DokumentenID("BAKO", "2024-01", "00", "plan.pdf", "", A, cs)
        ' FileName returns the bare file name without the directory.
        Assert.Equal("plan.pdf", Fall.Dokumente.FileName("BAKO", id, cs))
        Assert.Equal("%PDF plan", File.ReadAllText(Fall.Dokumente.GetDokument("BAKO", id, cs).FileName))
    End Sub

    ' ---------- appeals ----------

    <Fact>
    Public Sub Rechtsmittel_SaveListDelete()
        Dim cs = TestDb.NewDb("PendenzRecht", "PenRecht")
        For Each adr In {"ADR1", "ADR2"}
            ' ZNR "0" is stored as "00", as the next query shows.
            Assert.Equal("", New Akte.Rechtsmittel.Item("VM") With {.FallID = "2024-0001", .FallZNR = "0", .FallBEREICH = "VM", .Gruppe = "Rekurse",
                .AdressID = adr, .EingangAm = "01.02.2024"}.Save(U, cs))
        Next
        ' An item without an area is refused.
        Assert.Equal("BEREICH nicht definiert", New Akte.Rechtsmittel.Item("VM") With {.FallID = "2024-0001", .FallZNR = "00", .Gruppe = "Rekurse", .AdressID = "ADR1"}.Save(U, cs))
        ' The outcome column AUSGANG defaults to "-" and the title BEZ to "<untitled>".
        Assert.Equal("00|-|<untitled>", Scalar(cs, "SELECT ZNR, AUSGANG, BEZ FROM PendenzRecht WHERE ADRESSID='ADR1'"))
        Dim r As New Akte.Rechtsmittel("VM")
        Dim dt = r.GetItems("2024-0001", "00", cs)
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal(2, r.GetItems("2024-0001", "00", "Rekurse", cs).Rows.Count)
        ' Items are kept apart by area, so "BG" sees none of the "VM" rows.
        Assert.Equal(0, New Akte.Rechtsmittel("BG").GetItems("2024-0001", "00", cs).Rows.Count)
        Dim items As New Akte.Rechtsmittel.Items("VM")
        items.Read("FALLID='2024-0001'", "", cs)
        Assert.Equal(2, items.List.Count)
        ' an item read back keeps its area and saves to its own row
        Assert.Equal("VM", items.List(0).FallBEREICH)
        Assert.Equal("", items.List(0).Save(U, cs))
        ' Saving a read-back item updates its row, and the count stays at 2.
        Assert.Equal(2, r.GetItems("2024-0001", "00", cs).Rows.Count)
        Dim id = dt.Rows(0)("ID").ToString()
        ' AdressID resolves an item ID back to its address within the case.
        Assert.Equal(dt.Rows(0)("ADRESSID").ToString(), r.AdressID("2024-0001", "00", id, cs))
        Assert.Equal("", r.Delete(id, cs))
        Assert.Equal(1, r.GetItems("2024-0001", "00", cs).Rows.Count)
        ' Default parameters give three appeal groups.
        Assert.Equal(3, r.GetGruppen(New Karteien.Mandant.CurrentParameter()).Count)
    End Sub

    ' ---------- status ----------

    <Fact>
    Public Sub Status_SuspendAndReset()
        Dim cs = TestDb.NewDb("PenStatus", "PendenzStatus")
        Dim st As New Akte.Status.Item With {.ModulID = "BAKO", .StatusCode = "SISTIERT", .FallID = "2024-01", .FallZNR = "00"}
        Assert.Equal("", st.Save(U, cs))
        Assert.Equal("", New Akte.Status.Item With {.ModulID = "BAKO", .StatusCode = "BEWILLIGT", .FallID = "2024-01", .FallZNR = "00", .DatumVON = "01.03.2024"}.Save(U, cs))
        ' A PEKO status item without an area is refused. The BAKO and ANBU items in this test are
        ' saved without an area being set.
        Assert.Equal("BEREICH nicht definiert", New Akte.Status.Item With {.ModulID = "PEKO", .StatusCode = "SISTIERT", .FallID = "F", .FallZNR = "00"}.Save(U, cs))
        ' another module's status is found where it was saved
        Assert.Equal("", New Akte.Status.Item With {.ModulID = "ANBU", .StatusCode = "SISTIERT", .FallID = "2024-02", .FallZNR = "00"}.Save(U, cs))
        Assert.True(Akte.Status.IstSistiert("ANBU", "2024-02", "00", "", cs))
        ' VON defaults to today's date, and BIS and NOTIZ are stored as "-".
        Assert.Equal(Date.Today.ToString("dd.MM.yyyy") & "|-|-", Scalar(cs, "SELECT VON, BIS, NOTIZ FROM PenStatus WHERE ID='" & st.ItemID & "'"))
        Assert.True(Akte.Status.IstSistiert("BAKO", "2024-01", "00", "", cs))
        Assert.True(Akte.Status.IstBewilligt("BAKO", "2024-01", "00", "", cs))
        ' A second suspension for the same case is refused while the first is still open.
        Assert.Equal("Vorhandene Sistierung noch nicht erledigt.", Akte.Status.IstEingetragen("BAKO", "2024-01", "00", "", "SISTIERT", cs))
        Dim res = Akte.Status.Baugesuch("2024-01", "00", cs)
        ' While the case is suspended, Baugesuch reports it as inactive with the two status codes
        ' checked next.
        Assert.True(res.Inaktiv)
        Assert.Equal("6706|S", res.StatusCdGWR & "|" & res.StatusCdInternal)
        Assert.Equal("SISTIERT", Akte.Status.GetItem("BAKO", "2024-01", "00", "", Akte.Status.Codes.Sistiert, cs).StatusCode)
        Assert.Equal(2, Akte.Status.ToTable("BAKO", "2024-01", "00", "", cs).Rows.Count)
        ' ResetStatus is Friend; its caller is Bau.Dossier.Reaktivieren
        Dim reset = GetType(Akte.Status).GetMethod("ResetStatus", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        ' The argument order is module, status code, case ID, ZNR, area, then the two values also
        ' passed to Save.
        Assert.Equal("", reset.Invoke(Nothing, New Object() {"BAKO", "SISTIERT", "2024-01", "00", "", U, cs}))
        Assert.False(Akte.Status.IstSistiert("BAKO", "2024-01", "00", "", cs))
        ' Once the suspension is reset, the case is no longer inactive.
        Assert.False(Akte.Status.Baugesuch("2024-01", "00", cs).Inaktiv)
        ' ResetEntscheid clears the approval, so IstBewilligt turns false.
        Assert.Equal("", Akte.Status.ResetEntscheid("BAKO", "2024-01", "00", "", U, cs))
        Assert.False(Akte.Status.IstBewilligt("BAKO", "2024-01", "00", "", cs))
    End Sub

    ' ---------- procedure steps ----------

    Private Shared Function VerfahrenDb() As String
        ' Two steps are defined in FOLGE order. The case header's REGORT "R1" is what the
        ' open-steps list reports as VERANTW.
        Dim cs = TestDb.NewDb("Verfahren", "KPunkt", "PenPos", "PenKopf", "Bereich")
        TestDb.Exec(cs, "INSERT INTO KPunkt (MODUL,BEREICH,ID,FOLGE,BEZ,LC) VALUES ('BAKO','BG','K1','01','Eingang','N')")
        TestDb.Exec(cs, "INSERT INTO KPunkt (MODUL,BEREICH,ID,FOLGE,BEZ,LC) VALUES ('BAKO','BG','K2','02','Prüfung','N')")
        TestDb.Exec(cs, "INSERT INTO PenKopf (ID,ZNR,BEZ,REGORT,LC) VALUES ('2024-01','00','Neubau','R1','N')")
        Return cs
    End Function

    <Fact>
    Public Sub Verfahren_SaveReadNextDelete()
        Dim cs = VerfahrenDb()
        Assert.Equal("", New Verfahren.Item With {.Modul = "BAKO", .Bereich = "BG", .FallID = "2024-01", .KpunktID = "K1", .DatumPer = "10.04.2024", .ViewOrder = 1}.Save(U, cs))
        ' The date is accepted in ISO form (year-month-day) and reads back in day.month.year form.
        Assert.Equal("", New Verfahren.Item With {.Modul = "BAKO", .Bereich = "BG", .FallID = "2024-01", .KpunktID = "K2", .DatumPer = "2024-04-20", .ViewOrder = 2}.Save(U, cs))
        ' A step without a step ID is refused.
        Assert.Equal("ID KPUNKT nicht definiert", New Verfahren.Item With {.Modul = "BAKO", .Bereich = "BG", .FallID = "2024-01"}.Save(U, cs))
        ' A saved step gets ZNR '00', STATUS 0 and DAUER 5. VIEWORDER is padded to three digits,
        ' and DATSORT holds the date as year.month.day so it sorts as text.
        Assert.Equal("00|0|5|001|2024.04.10", Scalar(cs, "SELECT ZNR, STATUS, DAUER, VIEWORDER, DATSORT FROM Verfahren WHERE ID='K1'"))
        Assert.True(Verfahren.Basis.HasVerfahren("BAKO", "BG", "2024-01", "00", cs))
        Assert.False(Verfahren.Basis.HasVerfahren("BAKO", "BG", "2024-02", "00", cs))
        Dim items As New Verfahren.Items("BAKO", "BG", "2024-01", "00")
        items.Read("", cs)
        Assert.Equal(2, items.List.Count)
        Assert.Equal("Eingang", items.List(0).KpunktName)
        Assert.Equal("20.04.2024", items.List(1).DatumPer)
        ' After K1, the next step of the case is K2.
        Assert.Equal("K2", Verfahren.Basis.GetNextStep("BAKO", "BG", "K1", "2024-01", "00", cs))
        Assert.Equal(1, Verfahren.Basis.GetItems("BAKO", "BG", "2024-01", "00", "K1", New Karteien.Mandant.CurrentParameter(), cs).Count)
        Assert.Equal("", Verfahren.Basis.UpdateDatum("BAKO", "BG", "2024-01", "00", "K2", "22.04.2024", cs))
        ' An unreadable date is refused and the stored date stays as it was.
        Assert.Equal("Wert DATUM nicht korrekt", Verfahren.Basis.UpdateDatum("BAKO", "BG", "2024-01", "00", "K2", "x", cs))
        ' UpdateDatum rewrites DATSORT as well, in the same year.month.day form.
        Assert.Equal("2024.04.22", Scalar(cs, "SELECT DATSORT FROM Verfahren WHERE ID='K2'"))
        Assert.Equal("", Verfahren.Basis.Delete("BAKO", "BG", "2024-01", "00", "K2", cs))
        Assert.Equal(1, Count(cs, "Verfahren"))
    End Sub

    <Fact>
    Public Sub PendenteSchritte()
        Dim cs = VerfahrenDb()
        Call New Verfahren.Item With {.Modul = "BAKO", .Bereich = "BG", .FallID = "2024-01", .KpunktID = "K1", .DatumPer = "10.04.2024", .ViewOrder = 1}.Save(U, cs)
        Call New Verfahren.Item With {.Modul = "BAKO", .Bereich = "BG", .FallID = "2024-01", .KpunktID = "K2", .DatumPer = "10.04.2025", .ViewOrder = 2}.Save(U, cs)
        ' Only steps due on or before the cutoff are listed. With a cutoff at the end of 2024, K1
        ' is listed and K2, due in 2025, is not.
        Dim dt = Verfahren.Basis.GetPendenteSchritte1("BAKO", cs, "31.12.2024")
        Assert.Equal(1, dt.Rows.Count)
        ' The title puts the due date and "Baugesuch" plus the case ID on separate lines.
        Assert.Equal("10.04.2024" & Environment.NewLine & "Baugesuch 2024-01", dt.Rows(0)("Title"))
        ' The query string joins module, area, case, ZNR and step ID with "¦".
        Assert.Equal("BAKO¦BG¦2024-01¦00¦K1", dt.Rows(0)("QueryString"))
        Assert.Equal("R1", dt.Rows(0)("VERANTW"))
        ' A PenPos row for K1 marks that step as done, so it drops out of the list.
        TestDb.Exec(cs, "INSERT INTO PenPos (BEREICH,FALLID,ZNR,ID,FOLGE,DATUM,LC) VALUES ('BG','2024-01','00','K1','01','12.04.2024','N')")
        Assert.Equal(0, Verfahren.Basis.GetPendenteSchritte1("BAKO", cs, "31.12.2024").Rows.Count)
        ' Moving the cutoff to the end of 2025 brings K2 into the list.
        Assert.Equal(1, Verfahren.Basis.GetPendenteSchritte1("BAKO", cs, "31.12.2025").Rows.Count)
        ' task text with an apostrophe
        TestDb.Exec(cs, "UPDATE KPunkt SET NOTIZ='Brief an O''Brien' WHERE ID='K2'")
        Dim f As New Verfahren.Basis.GetPendenteSchritteFilter With {.arModule = {"BAKO"}, .FristenBis = "31.12.2025", .AufgabeText = "O'Brien"}
        ' The task-text filter matches text that contains an apostrophe and returns the note as
        ' stored.
        Assert.Equal("Brief an O'Brien", Verfahren.Basis.GetPendenteSchritte3(f, cs).Rows(0)("Notizen"))
        ' a day off on a Monday goes back to the Friday before
        Assert.Equal(#4/12/2024#, Verfahren.Basis.GetNextDatum("15.04.2024", New ArrayList From {"15.04.2024"}))
    End Sub
End Class
