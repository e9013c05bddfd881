' Reads and writes calendar entries in SollStdDt, one row per calendar ID and date, and derives
' day lists and working-day counts from them. Row kinds are told apart by the ID text, whose
' values are the Typ constants; FERIEN and GESPERRT rows also carry an end date DATUMBIS, which is
' expanded day by day where rows are read. Date lists pass between methods as ArrayLists of
' "dd.MM.yyyy" strings, so IndexOf lookups depend on that exact format. The built-in holiday
' tables from GetDefaultFeiertage and GetFeiertageVariabel feed both SaveDefaults, which stores
' them through Item.Save, and the fallback in FerienUndFeiertage. Every DataLayer call here and in
' the nested classes uses the shared provider type pt.
Imports gecko.runtime

Namespace Karteien
Public Class Kalender
    ''' <summary>
    ''' Table that holds all calendar rows; the queries here and in Item and Items use it, except
    ''' GetFerienUndFeiertageSql, GetSitzungen and the employee queries, which spell SollStdDt out
    ''' literally.
    ''' </summary>
    Private Const cTableName As String = "SollStdDt"
    ''' <summary>
    ''' Shared provider handed to every DataLayer call in this class and its nested classes, so
    ''' changing it switches all of them at once.
    ''' </summary>
    Private Shared pt As DataLayer.ProviderType = DataLayer.ProviderType.SqlServer

    ''' <summary>
    ''' Column names of SollStdDt, used both to build SQL and to read DataRows. The private Dummy
    ''' field exists because a Visual Basic Structure must declare at least one instance member; the
    ''' code reads only the constants.
    ''' </summary>
    Public Structure DefTbl
        Private Dummy As String
        Public Const ID As String = "ID"
        Public Const DATUM As String = "DATUM"
        Public Const DATUMBIS As String = "DATUMBIS"
        Public Const JAHR As String = "JAHR"
        Public Const MONAT As String = "MONAT"
        Public Const TAG As String = "TAG"
        Public Const NOTIZ As String = "NOTIZ"
        Public Const SOLL As String = "SOLL"
        Public Const BENUTZER As String = "BENUTZER"
        Public Const MDATUM As String = "MDATUM"
    End Structure

    ''' <summary>
    ''' Fixed list of five group keys with display labels. Each key equals one of the Typ constants
    ''' (ALLGEMEIN is Typ.Feiertage, FERIEN, SCHULFREI, SITZUNGEN, GESPERRT), so a chosen key can be
    ''' compared with those constants directly.
    ''' </summary>
    Public Shared Function Kalendergruppen() As List(Of KeyValuePair(Of String, String))
        Const cGruppe As String = "KALENDER"
        Dim aList As New List(Of KeyValuePair(Of String, String))
        aList.Add(New KeyValuePair(Of String, String)("ALLGEMEIN", "Feiertage"))
        aList.Add(New KeyValuePair(Of String, String)("FERIEN", "Schulferien"))
        aList.Add(New KeyValuePair(Of String, String)("SCHULFREI", "Schulfreie Tage"))
        aList.Add(New KeyValuePair(Of String, String)("SITZUNGEN", "Sitzungen (Exekutive, Kommissionen)"))
        aList.Add(New KeyValuePair(Of String, String)("GESPERRT", "Sperrplan Reservationen"))
        Return aList
    End Function
    Public Shared ReadOnly Property Kalendergruppe(ByVal pKalenderID As String, ByVal areaID As String, ByVal connectString As String) As String
        Get
            areaID = "" 'Wird zurzeit NICHT verwendet
            ' Asks Basis.GetValue for field OPTION1 of internal code pKalenderID under group
            ' KALENDER; GetSitzungen relies on the same OPTION1 value being SITZUNGEN to recognise
            ' meeting calendars.
            Dim s As String = Basis.GetValue(Karteien.Basis.typeOfKartei.InternCode, "OPTION1", pKalenderID, areaID, connectString, "KALENDER", "")
            Return s
        End Get
    End Property
    Public Sub New()
    End Sub
    ''' <summary>Holt alle Tage des definierten Kalenders.</summary>
    ''' <param name="pKalenderID">(OPTIONAL) entweder einzelne Kalender-ID oder '' für die Feiertage</param>
    ''' <returns>Tage</returns>
    Public Shared Function GetKalenderTage(ByVal pKalenderID As String, ByVal connectString As String) As DataTable
        ' An empty ID selects the holiday calendar ALLGEMEIN, so callers can pass "" to get the
        ' general holidays.
        If pKalenderID.Length = 0 Then pKalenderID = Kalender.Typ.Feiertage
        Dim sTable As String = cTableName
        Dim sSQL As String = "SELECT "
        sSQL &= Kalender.DefTbl.DATUM
        sSQL &= " FROM " & sTable
        ' Single quotes in the ID are doubled so the value stays one SQL string literal. Only
        ' DATUM is selected, which is the column Arbeitstage filters on when this table is passed
        ' as dtKalenderTage.
        sSQL &= " WHERE " & DefTbl.ID & "='" & Replace(pKalenderID, "'", "''") & "'"
        Dim dt As DataTable = DataLayer.GetData(sSQL, Nothing, connectString, pt, "", Nothing)
        Return dt
    End Function
    ''' <summary>Ermittelt alle Arbeitstage im definierten (Kalender-)Bereich.</summary>
    ''' <param name="pJahr">Jahr (optional, nur wenn pDatumAb und pDatumBis nicht definiert)</param>
    ''' <param name="pMonat">Monat (optional, nur wenn pDatumAb und pDatumBis nicht definiert)</param>
    ''' <param name="pDatumAb">Startdatum (optional, wenn pMonat definiert)</param>
    ''' <param name="pDatumBis">Enddatum (optional)</param>
    ''' <param name="dtKalenderTage">Nicht Arbeitstage werden ausgezogen</param>
    ''' <returns>Anzahl Arbeitstage</returns>
    ''' <remarks>
    ''' Anzahl Arbeitstage:
    ''' <list type="bullet">
    ''' <item>Dauer (pDatumAb-pDatumBis)</item>
    ''' <item>weniger Samstage und Sonntage</item>
    ''' <item>weniger Tage von dtKalenderTage</item>
    ''' </list>
    ''' </remarks>
    Public Shared Function Arbeitstage(ByVal pJahr As String, ByVal pMonat As String, ByVal pDatumAb As String, ByVal pDatumBis As String, ByVal dtKalenderTage As DataTable) As Integer
        ' Counts Monday to Friday days in an inclusive range, then takes off weekdays listed in
        ' dtKalenderTage. When a date string is not a valid date, the start falls back to the 1st
        ' and the end to the last day of pMonat in pJahr. Example: pJahr "2024", pMonat "3", both
        ' dates empty gives 01.03.2024 to 31.03.2024 with 21 weekdays; a table holding one row for
        ' 29.03.2024 lowers the result to 20.
        Dim nArbeitstage As Integer = 0

        Dim sAbJahr As String = String.Empty
        Dim sBisJahr As String = String.Empty
        Dim sDatumAb As String = String.Empty
        Dim sDatumBis As String = String.Empty

        ' Valid dates are turned into dd.MM.yyyy text and parsed back by CDate below; sAbJahr and
        ' sBisJahr matter only for the fallback.
        If Validation.IsDate(pDatumAb) Then
            sDatumAb = CDate(pDatumAb).ToString("dd.MM.yyyy")
            sAbJahr = CDate(pDatumAb).Year.ToString
        Else
            sAbJahr = pJahr
            ' The fallback text looks like "01.3.2024" and is parsed by CDate below in the current
            ' culture, so pMonat and pJahr must be numeric for it to form a date.
            sDatumAb = "01." & pMonat & "." & sAbJahr
        End If
        If Validation.IsDate(pDatumBis) Then
            sDatumBis = CDate(pDatumBis).ToString("dd.MM.yyyy")
            sBisJahr = CDate(pDatumBis).Year.ToString
        Else
            sBisJahr = pJahr
            ' The last day is the 1st plus DaysInMonth minus one, e.g. February 2024: 1st plus 28
            ' days gives 29.02.2024. CInt throws on an empty or non-numeric pJahr or pMonat, so
            ' this branch needs both.
            Dim datJahresEnde As Date = New Date(CInt(sBisJahr), CInt(pMonat), 1)
            Dim nDays As Integer = System.DateTime.DaysInMonth(CInt(sBisJahr), CInt(pMonat))
            datJahresEnde = datJahresEnde.AddDays(nDays - 1)
            sDatumBis = datJahresEnde.ToString("dd.MM.yyyy")
        End If
        Dim datAb As Date = CDate(sDatumAb)
        Dim datBis As Date = CDate(sDatumBis)

        ' Both ends count, hence the +1: 01.03 to 31.03 is a 30-day span and gives 31 days. If the
        ' end lies before the start the count is zero or negative, the loop does not run and the
        ' result is 0.
        Dim oTS As TimeSpan = datBis.Subtract(datAb)
        Dim nGesamtTage As Integer = oTS.Days + 1
        Dim i As Integer
        Dim datTemp As Date
        For i = 0 To nGesamtTage - 1
            datTemp = datAb.AddDays(i)
            Select Case datTemp.DayOfWeek
                ' Weekend days are skipped before the table lookup, so a listed date that falls on
                ' a Saturday or Sunday does not reduce the count.
                Case DayOfWeek.Saturday, DayOfWeek.Sunday
                    'Kein Arbeitstag
                Case Else
                    ' The weekday is counted first and taken back below if the table lists it; the
                    ' filter compares the DATUM column with dd.MM.yyyy text.
                    nArbeitstage += 1
                    If Not dtKalenderTage Is Nothing Then
                        Dim sDate As String = datTemp.ToString("dd.MM.yyyy")
                        Dim sFilter As String = "DATUM='" & sDate & "'"
                        Dim drw() As DataRow = dtKalenderTage.Select(sFilter)
                        If Not drw Is Nothing Then
                            ' Only exactly one matching row removes the day; no match keeps it,
                            ' and two or more rows for the same date also keep it, so duplicate
                            ' rows in dtKalenderTage subtract nothing.
                            If drw.Length = 1 Then
                                nArbeitstage -= 1
                            End If
                        End If
                    End If
            End Select
        Next

        Return nArbeitstage
    End Function
    ''' <summary>
    ''' Date-range form: it passes empty year and month, so both dates must be valid; an invalid
    ''' start leaves a text CDate cannot parse and an invalid end makes CInt("") throw.
    ''' </summary>
    Public Shared Function Arbeitstage(ByVal pDatumVON As String, ByVal pDatumBIS As String, ByVal dtKalenderTage As DataTable) As Integer
        Dim nAT As Integer = Arbeitstage("", "", pDatumVON, pDatumBIS, dtKalenderTage)
        Return nAT
    End Function
    ''' <summary>Ermittelt alle Ferientage und Feiertage für definiertes Jahr.</summary>
    ''' <param name="jahrStart">Startjahr</param>
    ''' <param name="jahrEnde">Endjahr (optional)</param>
    ''' <returns>Array mit Datum als String</returns>
    ''' <remarks>
    ''' Bei Mehrjahresdefinitionen wird von jahrStart-1 bis jahrStart+1 gesucht.
    ''' </remarks>
    Public Shared Function FerienUndFeiertage(ByVal jahrStart As Integer, ByVal connectString As String, Optional ByVal jahrEnde As Integer = 0) As ArrayList
        ' Gathers FERIEN, SCHULFREI, ALLGEMEIN and SYSTEM days from JAHR jahrStart-1 up to the end
        ' year into one list without duplicates, rows taken in JAHR, MONAT, TAG order. If the rows
        ' yield no date at all, the built-in defaults for jahrStart are used; if GetData returns
        ' Nothing, the list stays empty and no defaults are added.
        Dim alDaten As New ArrayList ' imutable - siehe separate Funktion 'GetFerienUndFeiertageSql'
        Dim sSQL As String = GetFerienUndFeiertageSql(jahrStart, jahrEnde)
        Dim dt As DataTable = DataLayer.GetData(sSQL, Nothing, connectString, pt, "", Nothing)
        If Not dt Is Nothing Then
            For Each dr As DataRow In dt.Rows
                ' The helper adds into the list it receives and hands back that same instance, so
                ' the reassignment keeps one list throughout.
                alDaten = AddFerienUndFeiertageToArray(alDaten, dr)
            Next
            If alDaten.Count = 0 Then
                alDaten = FeiertageDefault(alDaten, jahrStart)
            End If
        End If
        Return alDaten
    End Function
    ''' <summary>Adds DATE (or DATE-PERIOD) to given Array.</summary>
    ''' <param name="al">Array to be FILLED with DateStrings dd.MM.yyyy</param>
    ''' <param name="dr">DataRow out of Kalender-Tabelle</param>
    ''' <returns>ARRAY ("DATUM" from Kalender)</returns>
    ''' <remarks>
    ''' IF NOT PERIOD:
    ''' <list type="bullet">
    ''' <item>AddDate to ARRAY</item>
    ''' </list>
    ''' 
    ''' IF PERIOD:
    ''' <list type="bullet">
    ''' <item>Loop through TIMESPAN; berechnetes Datum ist DatumAb plus Counter; wenn es NICHT bereits existiert - add Datum to ARRAY</item>
    ''' </list>
    ''' </remarks>
    Public Shared Function AddFerienUndFeiertageToArray(ByVal al As ArrayList, ByVal dr As DataRow) As ArrayList
        ' Adds into the caller's list in place and also returns it. Rows with an invalid DATUM add
        ' nothing, and so do FERIEN rows without a valid DATUMBIS. Example: FERIEN 23.12.2024 to
        ' 02.01.2025 gives a span of 10 days, the loop runs 0 to 10 and adds 11 dates. The IndexOf
        ' check scans the whole list, so the cost grows with the list.
        If Not dr Is Nothing Then
            If Validation.IsDate(dr.Item(Kalender.DefTbl.DATUM)) Then
                Dim datAb As Date = CDate(dr.Item(Kalender.DefTbl.DATUM))
                Dim sKalenderID As String = Format.ToString(dr.Item(DefTbl.ID))
                ' Only FERIEN rows are expanded; SCHULFREI, ALLGEMEIN and SYSTEM rows contribute
                ' their DATUM alone even if DATUMBIS holds a value.
                Select Case sKalenderID
                    Case Kalender.Typ.Ferienplan
                        If Validation.IsDate(dr.Item(Kalender.DefTbl.DATUMBIS)) Then
                            Dim datBis As Date = CDate(dr.Item(Kalender.DefTbl.DATUMBIS))
                            Dim oTS As TimeSpan = datBis.Subtract(datAb)
                            Dim a As Integer
                            Dim datTemp As Date
                            For a = 0 To oTS.Days
                                datTemp = datAb.AddDays(a)
                                If al.IndexOf(datTemp.ToString("dd.MM.yyyy")) = -1 Then
                                    al.Add(datTemp.ToString("dd.MM.yyyy"))
                                End If
                            Next
                        End If
                    Case Else
                        If al.IndexOf(datAb.ToString("dd.MM.yyyy")) = -1 Then
                            al.Add(datAb.ToString("dd.MM.yyyy"))
                        End If
                End Select
            End If
        End If
        Return al
    End Function
    ''' <summary>
    ''' Fills the list only while it is empty. The canton argument "" reaches the Case Else branches
    ''' of both builders, giving 8 fixed plus 5 movable entries, each "dd.MM" plus "." plus the
    ''' year. For years without a Case in GetFeiertageVariabel the five movable date cells are
    ''' Nothing when the year is appended.
    ''' </summary>
    Public Shared Function FeiertageDefault(ByVal al As ArrayList, ByVal jahrStart As Integer) As ArrayList
        If al.Count = 0 Then
            Dim sJahr As String = jahrStart.ToString
            Dim arEintrag(,) As String
            arEintrag = Kalender.GetDefaultFeiertage("")
            arEintrag = Kalender.GetFeiertageVariabel(sJahr, "", arEintrag)
            Dim sFeiertagEintrag As String
            Dim a As Integer
            ' Dimension 1 counts the entries; dimension 0 holds the "dd.MM" date at index 0 and
            ' the name at index 1, and only the date is used here.
            For a = 0 To arEintrag.GetLength(1) - 1
                sFeiertagEintrag = arEintrag(0, a) & "." & sJahr
                al.Add(sFeiertagEintrag)
            Next
        End If
        Return al
    End Function
    ''' <summary>Sql-Statement für Select Ferientage und Feiertage für definiertes Jahr.</summary>
    ''' <param name="jahrStart">Startjahr</param>
    ''' <param name="jahrEnde">Endjahr (optional)</param>
    ''' <returns>SQL-String</returns>
    ''' <remarks>Bei Mehrjahresdefinitionen wird von jahrStart-1 bis jahrStart+1 gesucht.</remarks>
    Public Shared Function GetFerienUndFeiertageSql(ByVal jahrStart As Integer, ByVal jahrEnde As Integer) As String
        ' jahrEnde 0 means jahrStart+1 and 99 drops the upper bound. Example: jahrStart 2024 with
        ' jahrEnde 0 gives JAHR>='2023' AND JAHR<='2025'. JAHR is compared as quoted text, which
        ' orders four-digit years correctly. Table and column names are written literally here, so
        ' renaming them in DefTbl or cTableName does not change this query.
        If jahrEnde = 0 Then jahrEnde = jahrStart + 1
        Dim sSQL As String
        sSQL = "SELECT ID"
        sSQL &= ", DATUM"
        sSQL &= ", DATUMBIS"
        sSQL &= " FROM SollStdDt"
        sSQL &= " WHERE ID IN ('" & Kalender.Typ.Ferienplan & "','" & Kalender.Typ.Schulfrei & "','" & Kalender.Typ.Feiertage & "','" & Kalender.Typ.FeiertageOld & "')"
        sSQL &= " AND JAHR>='" & (jahrStart - 1).ToString & "'"
        If jahrEnde <> 99 Then sSQL &= " AND JAHR<='" & jahrEnde.ToString & "'"
        sSQL &= " ORDER BY JAHR, MONAT, TAG"
        Return sSQL
    End Function
    ''' <summary>Ermittlung ob definierte Arbeitsperiode in einem gesperrten Bereich liegt.</summary>
    ''' <param name="datumAb">Start-Datum</param>
    ''' <param name="datumBis">End-Datum</param>
    ''' <param name="connectString">Connectionstring</param>
    ''' <returns>Gesperrt ODER NichtGesperrt</returns>
    Public Shared Function PeriodeGesperrt(ByVal datumAb As String, ByVal datumBis As String, ByVal connectString As String) As Boolean
        ' Loads every GESPERRT row from the year before the start onward, expands each DATUM to
        ' DATUMBIS range into day strings, then tests each day of datumAb to datumBis and returns
        ' True at the first hit. An invalid datumAb returns False without a query. Example:
        ' blocked 20.12.2024 to 05.01.2025 (JAHR 2024) and period 02.01.2025 to 10.01.2025 give
        ' the filter JAHR>='2024', the row is loaded and 02.01.2025 matches, so the result is
        ' True.
        If Not Validation.IsDate(datumAb) Then Return False
        Dim dtGesperrt As DataTable
        Dim sJahrVon As String = CDate(datumAb).ToString("yyyy")
        Dim alG As New ArrayList
        'Einlesen aller in der Datenbank definierten Schutzbereiche (GESPERRT)
        Dim sSQL As String
        sSQL = "SELECT " & Kalender.DefTbl.DATUM
        sSQL &= ", " & Kalender.DefTbl.DATUMBIS
        sSQL &= " FROM " & cTableName
        sSQL &= " WHERE " & Kalender.DefTbl.ID & "='" & Kalender.Typ.Sperrplan & "'"
        ' Blocked rows are filtered by JAHR, which Save derives from the start date DATUM, not
        ' from DATUMBIS, so the previous year is included for ranges that start in December.
        sSQL &= " AND " & Kalender.DefTbl.JAHR & ">='" & (CInt(sJahrVon) - 1).ToString & "'"
        sSQL &= " ORDER BY " & Kalender.DefTbl.JAHR
        dtGesperrt = DataLayer.GetData(sSQL, Nothing, connectString, pt, "", Nothing)
        If Not dtGesperrt Is Nothing Then
            ' Rows without a valid DATUMBIS add no days, not even their start date. No upper year
            ' bound is set, so blocked ranges of all later years are loaded too, and overlapping
            ' ranges add the same day more than once.
            Dim datSchuAb, datSchuBis As Date
            For Each dr As DataRow In dtGesperrt.Rows
                If Validation.IsDate(dr.Item(Kalender.DefTbl.DATUM)) Then
                    datSchuAb = CDate(dr.Item(Kalender.DefTbl.DATUM))
                    If Validation.IsDate(dr.Item(Kalender.DefTbl.DATUMBIS)) Then
                        datSchuBis = CDate(dr.Item(Kalender.DefTbl.DATUMBIS))
                        Dim oTS As TimeSpan = datSchuBis.Subtract(datSchuAb)
                        Dim a As Integer
                        Dim datTemp As Date
                        For a = 0 To oTS.Days
                            datTemp = datSchuAb.AddDays(a)
                            alG.Add(datTemp.ToString("dd.MM.yyyy"))
                        Next
                    End If
                End If
            Next
        End If
        ' alG is created with New above, so this test always passes and the check always runs.
        If Not alG Is Nothing Then
            'Check ob Rapportperiode in gesperrten Bereich fällt
            Dim datRapBis As Date
            Dim nTage As Integer = 1
            Dim oTS As TimeSpan
            ' Without a valid datumBis nTage stays 1 and only datumAb is tested; a datumBis before
            ' datumAb gives nTage of zero or less, so no day is tested and the result is False.
            If Validation.IsDate(datumBis) Then
                datRapBis = Convert.ToDateTime(datumBis)
                oTS = datRapBis.Subtract(CDate(datumAb))
                nTage = oTS.Days + 1
            End If
            Dim datTemp As Date
            Dim i As Integer, nIndex As Integer
            For i = 0 To nTage - 1
                datTemp = CDate(datumAb).AddDays(i)
                nIndex = alG.IndexOf(datTemp.ToString("dd.MM.yyyy"))
                If nIndex <> -1 Then
                    'Periode liegt in Sperrbereich
                    Return True
                End If
            Next
        End If
        Return False
    End Function
    ''' <summary>
    ''' Delegates to InternCode.ToList with group KALENDER and filter SITZUNGEN, passing
    ''' addEmptySelection through unchanged.
    ''' </summary>
    Public Shared Function SitzungsKalender(ByVal addEmptySelection As Boolean, ByVal connectString As String) As List(Of KeyValuePair(Of String, String))
        'Sitzungen (Exekutive, Kommissionen)
        Dim alSitzungen As List(Of KeyValuePair(Of String, String))
        alSitzungen = InternCode.ToList("KALENDER", connectString, addEmptySelection, "SITZUNGEN")
        Return alSitzungen
    End Function
    ''' <summary>Holt alle Sitzungen für definierten Tag zurück.</summary>
    ''' <param name="pDatum">Datum</param>
    ''' <param name="connectString">Connectionstring</param>
    ''' <returns>DataView oder Nothing</returns>
    ''' <remarks>Wird in Rapport für Tabelle "MASchicht" verwendet</remarks>
    Public Shared Function GetSitzungen(ByVal connectString As String, Optional ByVal pDatum As String = "") As DataView
        ' A calendar counts as a meeting calendar when its ID is an internal code of group
        ' KALENDER with OPTION1 SITZUNGEN, not by the ID text itself. The optional pDatum is
        ' compared with DATUM as a quoted literal with quotes doubled. Returns Nothing when
        ' GetData returns Nothing, and an empty view when no row matches.
        Dim dv As DataView = Nothing
        Dim dtTemp As DataTable
        Dim sSQL As String
        sSQL = "SELECT SollStdDt.ID"
        sSQL &= ", SollStdDt.NOTIZ"
        sSQL &= ", SollStdDt.DATUM"
        sSQL &= ", MyInternCode.BEZ"
        sSQL &= " FROM SollStdDt"
        sSQL &= " INNER JOIN MyInternCode ON (SollStdDt.ID=MyInternCode.ID"
        sSQL &= " AND MyInternCode.GRUPPE='KALENDER')"
        sSQL &= " WHERE MyInternCode.OPTION1='SITZUNGEN'"
        If pDatum.Length <> 0 Then
            sSQL &= " AND SollStdDt.DATUM='" & Replace(pDatum, "'", "''") & "'"
        End If
        dtTemp = DataLayer.GetData(sSQL, Nothing, connectString, pt, "", Nothing)
        If Not dtTemp Is Nothing Then
            'TEMP DataTable
            Dim dt As DataTable = New DataTable("Sitzungsdaten")
            With dt
                .Columns.Add("ID", Type.GetType("System.String"))
                .Columns.Add("NOTIZ", Type.GetType("System.String"))
                .Columns.Add("DATUM", Type.GetType("System.DateTime"))
            End With
            Dim sNotiz As String
            Dim dr As DataRow, drNew As DataRow
            For Each dr In dtTemp.Rows
                drNew = dt.NewRow
                sNotiz = Format.ToString(dr("NOTIZ"))
                ' An empty note is replaced by BEZ, the label of the internal code, so every row
                ' shows some text.
                If sNotiz.Length = 0 Then sNotiz = Format.ToString(dr("BEZ"))
                drNew("ID") = dr("ID")
                drNew("NOTIZ") = sNotiz
                drNew("DATUM") = dr("DATUM")
                dt.Rows.Add(drNew)
            Next
            dv = New DataView(dt)
            With dv
                ' The view is read-only; callers cannot add, edit or delete rows through it.
                .AllowDelete = False
                .AllowNew = False
                .AllowEdit = False
                .Sort = "DATUM ASC"
            End With
        End If
        Return dv
    End Function
    ''' <summary>
    ''' Finds an employee's zero-target days: StammJahr rows of TYP 'M' with that ID give a STDPLAN
    ''' per year, SollStd with that ID and year gives the KALENDER, and that calendar's SollStdDt
    ''' rows of the same year with SOLL=0 are returned. An empty pJahr covers all years. The result
    ''' is dd.MM.yyyy text in JAHR, MONAT, TAG order; rows with an invalid DATUM are skipped and a
    ''' Nothing result from GetData gives an empty list.
    ''' </summary>
    Public Shared Function FeiertageForRapportierung(ByVal pMitarbeiterID As String, ByVal pJahr As String, ByVal connectString As String) As ArrayList
        Dim dt As DataTable
        Dim sSQL As String
        sSQL = "SELECT SollStdDt.DATUM"
        sSQL &= " FROM SollStdDt"
        sSQL &= " INNER JOIN SollStd ON (SollStdDt.ID=SollStd.KALENDER"
        sSQL &= " AND SollStdDt.JAHR=SollStd.JAHR)"
        sSQL &= " INNER JOIN StammJahr ON (SollStd.ID=StammJahr.STDPLAN"
        sSQL &= " AND SollStd.JAHR=StammJahr.JAHR"
        sSQL &= " AND StammJahr.TYP='M')"
        sSQL &= " WHERE StammJahr.ID='" & Replace(pMitarbeiterID, "'", "''") & "'"
        sSQL &= " AND SollStdDt.SOLL=0"
        If pJahr.Length <> 0 Then sSQL &= " AND SollStdDt.JAHR='" & Replace(pJahr, "'", "''") & "'"
        sSQL &= " ORDER BY SollStdDt.JAHR"
        sSQL &= ", SollStdDt.MONAT"
        sSQL &= ", SollStdDt.TAG"
        dt = DataLayer.GetData(sSQL, Nothing, connectString, pt, "", Nothing)
        'Convert Datum to STRING
        Dim al As New ArrayList 'immutable - KVP pourrait ajouter <plus tard> la NOTIZ
        If Not dt Is Nothing Then
            For Each dr As DataRow In dt.Rows
                If Validation.IsDate(dr.Item(Kalender.DefTbl.DATUM)) Then
                    al.Add(CDate(dr("DATUM")).ToString("dd.MM.yyyy"))
                End If
            Next
        End If
        Return al
    End Function
    ''' <summary>Holt die Sollstunden eines Jahres in der Form eines DataTables zurück.</summary>
    ''' <param name="pMitarbeiterID">Mitarbeiter-ID</param>
    ''' <returns>Feiertage + Sollstunden</returns>
    Public Shared Function GetSollstunden(ByVal pMitarbeiterID As String, ByVal connectString As String) As DataTable
        ' Same join as FeiertageForRapportierung but without the SOLL and year filters, so it
        ' returns DATUM and SOLL for every year of the employee's plan, zero-target days included;
        ' the table comes straight from GetData and can be Nothing.
        Dim dt As DataTable
        Dim sSQL As String
        sSQL = "SELECT SollStdDt.DATUM"
        sSQL &= ", SollStdDt.SOLL"
        sSQL &= " FROM SollStdDt"
        sSQL &= " INNER JOIN SollStd ON (SollStdDt.ID=SollStd.KALENDER"
        sSQL &= " AND SollStdDt.JAHR=SollStd.JAHR)"
        sSQL &= " INNER JOIN StammJahr ON (SollStd.ID=StammJahr.STDPLAN"
        sSQL &= " AND SollStd.JAHR=StammJahr.JAHR"
        sSQL &= " AND StammJahr.TYP='M')"
        sSQL &= " WHERE StammJahr.ID='" & Replace(pMitarbeiterID, "'", "''") & "'"
        sSQL &= " ORDER BY SollStdDt.JAHR"
        sSQL &= ", SollStdDt.MONAT"
        sSQL &= ", SollStdDt.TAG"
        dt = DataLayer.GetData(sSQL, Nothing, connectString, pt, "", Nothing)
        Return dt
    End Function
    ''' <summary>
    ''' Stores the built-in holidays for pKanton and pJahr in calendar pKalenderID, each with target
    ''' 0 and its name as Notiz, via Item.Save with ID and date as key. Example: pJahr "2024" and
    ''' entry "01.08" give Datum "01.08.2024". The loop stops at the first error and returns its
    ''' message; entries saved before it remain.
    ''' </summary>
    Public Shared Function SaveDefaults(ByVal pKalenderID As String, ByVal pJahr As String, ByVal pKanton As String, ByVal benutzerID As String, ByVal connectString As String) As String
        Dim sError As String = ""
        Dim arEintrag(,) As String
        arEintrag = Kalender.GetDefaultFeiertage(pKanton)
        arEintrag = Kalender.GetFeiertageVariabel(pJahr, pKanton, arEintrag)
        Dim i As Integer
        Dim oKal As Kalender.Item
        For i = 0 To arEintrag.GetLength(1) - 1
            oKal = New Karteien.Kalender.Item
            With oKal
                .KalenderID = pKalenderID
                .Datum = arEintrag(0, i) & "." & pJahr
                .Tagessoll = "0"
                .Notiz = arEintrag(1, i)
            End With
            sError = oKal.Save(benutzerID, connectString)
            If sError.Length <> 0 Then Exit For
        Next
        Return sError
    End Function
    ''' <summary>
    ''' Returns a 2 by n array: row 0 holds "dd.MM" dates, row 1 names. Column counts are BE 5, ZH
    ''' 6, SZ 9, LU 10 and 8 for any other value including "". The sizes set in the first Select
    ''' must match the indexes filled in the second, so adding a date for a canton needs changes in
    ''' both.
    ''' </summary>
    Private Shared Function GetDefaultFeiertage(ByVal pKanton As String) As String(,)
        'GESETZLICHER FEIERTAG...UM JEDEN PREIS DEFINIEREN
        Dim arEintrag(1, 4) As String
        Select Case pKanton
            Case "BE"
            Case "ZH"
                ' ReDim takes upper bounds, so (1, 5) means 2 rows of 6 columns.
                ReDim arEintrag(1, 5)
            Case "SZ"
                ReDim arEintrag(1, 8)
            Case "LU"
                ReDim arEintrag(1, 9)
            Case Else
                ReDim arEintrag(1, 7)
        End Select
        arEintrag(0, 0) = "01.01"
        arEintrag(1, 0) = "Neujahrstag"
        arEintrag(0, 1) = "02.01"
        arEintrag(1, 1) = "Berchtoldstag"
        arEintrag(0, 2) = "01.08"
        arEintrag(1, 2) = "Bundesfeier"
        arEintrag(0, 3) = "25.12"
        arEintrag(1, 3) = "Weihnachtstag"
        arEintrag(0, 4) = "26.12"
        arEintrag(1, 4) = "Stephanstag"
        'PAS DE " GLISSEMENT " ICI...IL S'AGIT DU DEFAULT MINIMAL...ET PAS BEAUCOUP MOINS...POUR L'INSTANT
        Select Case pKanton
            Case "BE"
            Case "ZH"
                'Arbeitnehmer des Kantons und der Stadt ZH   Tag der Arbeit, 1. Mai
                arEintrag(0, 5) = "01.05"
                arEintrag(1, 5) = "Tag der Arbeit"
            ' Every canton other than BE and ZH lands here, which also covers the "" passed by
            ' FeiertageDefault; SZ and LU then fill their extra columns below.
            Case Else
                arEintrag(0, 5) = "15.08"
                arEintrag(1, 5) = "Maria Himmelfahrt"
                arEintrag(0, 6) = "01.11"
                arEintrag(1, 6) = "Allerheiligen"
                arEintrag(0, 7) = "08.12"
                arEintrag(1, 7) = "Maria Empfängnis"
                Select Case pKanton
                    Case "SZ"
                        arEintrag(0, 8) = "06.01"
                        arEintrag(1, 8) = "Heilige drei Könige"
                    Case "LU"
                        arEintrag(0, 8) = "24.12"
                        arEintrag(1, 8) = "Heiligabend"
                        arEintrag(0, 9) = "31.12"
                        arEintrag(1, 9) = "Silvester"
                End Select
        End Select
        Return arEintrag
    End Function
    ''' <summary>
    ''' Appends the movable holidays after the last existing column. The array widens by 4 for BE, 6
    ''' for ZH and 5 otherwise; ReDim Preserve is allowed because only the last dimension grows.
    ''' With the fixed days this gives BE 9, ZH 12, SZ 14, LU 15 and 13 columns for other cantons.
    ''' </summary>
    Private Shared Function GetFeiertageVariabel(ByVal pJahr As String, ByVal pKanton As String, ByVal arEintrag(,) As String) As String(,)
        'GESETZLICHER FEIERTAG...ET RAJOUTER
        Dim nLast As Integer = arEintrag.GetLength(1) - 1
        ' Fronleichnam goes into the fifth new slot except for BE and ZH; ZH uses the fifth and
        ' sixth slots for its own two days, and BE has no fifth slot.
        Dim bFronleichnam As Boolean = True
        Select Case pKanton
            Case "BE"
                bFronleichnam = False
                ReDim Preserve arEintrag(1, nLast + 4)
            Case "ZH"
                bFronleichnam = False
                ReDim Preserve arEintrag(1, nLast + 6)
            Case Else
                ReDim Preserve arEintrag(1, nLast + 5)
        End Select
        ' pJahr must match the four-digit text exactly; for a year without a Case the date cells
        ' stay Nothing while the names below are still set.
        Select Case pJahr
            ' Every year case fills the slots in the same order as the names assigned after the
            ' Select: Karfreitag, Ostermontag, Auffahrt, Pfingstmontag, then Fronleichnam or the
            ' two ZH days. A new year must keep that order.
            Case "2004"
                arEintrag(0, nLast + 1) = "09.04"
                arEintrag(0, nLast + 2) = "12.04"
                arEintrag(0, nLast + 3) = "20.05"
                arEintrag(0, nLast + 4) = "31.05"
                If bFronleichnam Then
                    arEintrag(0, nLast + 5) = "10.06"
                Else
                    Select Case pKanton
                        Case "ZH"
                            arEintrag(0, nLast + 5) = "19.04"
                            arEintrag(0, nLast + 6) = "13.09"
                    End Select
                End If
            Case "2005"
                arEintrag(0, nLast + 1) = "25.03"
                arEintrag(0, nLast + 2) = "28.03"
                arEintrag(0, nLast + 3) = "05.05"
                arEintrag(0, nLast + 4) = "16.05"
                If bFronleichnam Then
                    arEintrag(0, nLast + 5) = "26.05"
                Else
                    Select Case pKanton
                        Case "ZH"
                            arEintrag(0, nLast + 5) = "18.04"
                            arEintrag(0, nLast + 6) = "12.09"
                    End Select
                End If
            Case "2006"
                arEintrag(0, nLast + 1) = "14.04"
                arEintrag(0, nLast + 2) = "17.04"
                arEintrag(0, nLast + 3) = "25.05"
                arEintrag(0, nLast + 4) = "05.06"
                If bFronleichnam Then
                    arEintrag(0, nLast + 5) = "15.06"
                Else
                    Select Case pKanton
                        Case "ZH"
                            arEintrag(0, nLast + 5) = "24.04"
                            arEintrag(0, nLast + 6) = "11.09"
                    End Select
                End If

            Case "2007"
                arEintrag(0, nLast + 1) = "06.04"
                arEintrag(0, nLast + 2) = "09.04"
                arEintrag(0, nLast + 3) = "17.05"
                arEintrag(0, nLast + 4) = "28.05"
                If bFronleichnam Then
                    arEintrag(0, nLast + 5) = "07.06"
                Else
                    Select Case pKanton
                        Case "ZH"
                            arEintrag(0, nLast + 5) = "16.04"
                            arEintrag(0, nLast + 6) = "10.09"
                    End Select
                End If

            Case "2008"
                arEintrag(0, nLast + 1) = "21.03"
                arEintrag(0, nLast + 2) = "24.03"
                arEintrag(0, nLast + 3) = "01.05"
                arEintrag(0, nLast + 4) = "12.05"
                If bFronleichnam Then
                    arEintrag(0, nLast + 5) = "22.05"
                Else
                    Select Case pKanton
                        Case "ZH"
                            arEintrag(0, nLast + 5) = "14.04"
                            arEintrag(0, nLast + 6) = "15.09"
                    End Select
                End If

            Case "2009"
                arEintrag(0, nLast + 1) = "10.04"
                arEintrag(0, nLast + 2) = "13.04"
                arEintrag(0, nLast + 3) = "21.05"
                arEintrag(0, nLast + 4) = "01.06"
                If bFronleichnam Then
                    arEintrag(0, nLast + 5) = "11.06"
                Else
                    Select Case pKanton
                        Case "ZH"
                            arEintrag(0, nLast + 5) = "20.04"
                            arEintrag(0, nLast + 6) = "14.09"
                    End Select
                End If

            Case "2010"
                arEintrag(0, nLast + 1) = "02.04"
                arEintrag(0, nLast + 2) = "05.04"
                arEintrag(0, nLast + 3) = "13.05"
                arEintrag(0, nLast + 4) = "24.05"
                If bFronleichnam Then
                    arEintrag(0, nLast + 5) = "03.06"
                Else
                    Select Case pKanton
                        Case "ZH"
                            arEintrag(0, nLast + 5) = "19.04"
                            arEintrag(0, nLast + 6) = "13.09"
                    End Select
                End If

            Case "2011"
                arEintrag(0, nLast + 1) = "22.04"
                arEintrag(0, nLast + 2) = "25.04"
                arEintrag(0, nLast + 3) = "02.06"
                arEintrag(0, nLast + 4) = "13.06"
                If bFronleichnam Then
                    arEintrag(0, nLast + 5) = "23.06"
                Else
                    Select Case pKanton
                        Case "ZH"
                            arEintrag(0, nLast + 5) = "11.04"
                            arEintrag(0, nLast + 6) = "12.09"
                    End Select
                End If

            Case "2012"
                arEintrag(0, nLast + 1) = "06.04"
                arEintrag(0, nLast + 2) = "09.04"
                arEintrag(0, nLast + 3) = "17.05"
                arEintrag(0, nLast + 4) = "28.05"
                If bFronleichnam Then
                    arEintrag(0, nLast + 5) = "07.06"
                Else
                    Select Case pKanton
                        Case "ZH"
                            arEintrag(0, nLast + 5) = "16.04"
                            arEintrag(0, nLast + 6) = "10.09"
                    End Select
                End If

            Case "2013"
                arEintrag(0, nLast + 1) = "29.03"
                arEintrag(0, nLast + 2) = "01.04"
                arEintrag(0, nLast + 3) = "09.05"
                arEintrag(0, nLast + 4) = "20.05"
                If bFronleichnam Then
                    arEintrag(0, nLast + 5) = "30.05"
                Else
                    Select Case pKanton
                        Case "ZH"
                            arEintrag(0, nLast + 5) = "15.04"
                            arEintrag(0, nLast + 6) = "09.09"
                    End Select
                End If

            Case "2014"
                arEintrag(0, nLast + 1) = "18.04"
                arEintrag(0, nLast + 2) = "21.04"
                arEintrag(0, nLast + 3) = "29.05"
                arEintrag(0, nLast + 4) = "09.06"
                If bFronleichnam Then
                    arEintrag(0, nLast + 5) = "19.06"
                Else
                    Select Case pKanton
                        Case "ZH"
                            arEintrag(0, nLast + 5) = "28.04"
                            arEintrag(0, nLast + 6) = "15.09"
                    End Select
                End If

            Case "2015"
                arEintrag(0, nLast + 1) = "03.04"
                arEintrag(0, nLast + 2) = "06.04"
                arEintrag(0, nLast + 3) = "14.05"
                arEintrag(0, nLast + 4) = "25.05"
                If bFronleichnam Then
                    arEintrag(0, nLast + 5) = "04.06"
                Else
                    Select Case pKanton
                        Case "ZH"
                            arEintrag(0, nLast + 5) = "13.04"
                            arEintrag(0, nLast + 6) = "14.09"
                    End Select
                End If

            Case "2016"
                arEintrag(0, nLast + 1) = "25.03"
                arEintrag(0, nLast + 2) = "28.03"
                arEintrag(0, nLast + 3) = "05.05"
                arEintrag(0, nLast + 4) = "16.05"
                If bFronleichnam Then
                    arEintrag(0, nLast + 5) = "26.05"
                Else
                    Select Case pKanton
                        Case "ZH"
                            arEintrag(0, nLast + 5) = "18.04"
                            arEintrag(0, nLast + 6) = "12.09"
                    End Select
                End If

            Case "2017"
                arEintrag(0, nLast + 1) = "14.04"
                arEintrag(0, nLast + 2) = "17.04"
                arEintrag(0, nLast + 3) = "25.05"
                arEintrag(0, nLast + 4) = "05.06"
                If bFronleichnam Then
                    arEintrag(0, nLast + 5) = "15.06"
                Else
                    Select Case pKanton
                        Case "ZH"
                            arEintrag(0, nLast + 5) = "24.04"
                            arEintrag(0, nLast + 6) = "11.09"
                    End Select
                End If

            Case "2018"
                arEintrag(0, nLast + 1) = "30.03"
                arEintrag(0, nLast + 2) = "02.04"
                arEintrag(0, nLast + 3) = "10.05"
                arEintrag(0, nLast + 4) = "21.05"
                If bFronleichnam Then
                    arEintrag(0, nLast + 5) = "31.05"
                Else
                    Select Case pKanton
                        Case "ZH"
                            arEintrag(0, nLast + 5) = "16.04"
                            arEintrag(0, nLast + 6) = "10.09"
                    End Select
                End If

            Case "2019"
                arEintrag(0, nLast + 1) = "19.04"
                arEintrag(0, nLast + 2) = "22.04"
                arEintrag(0, nLast + 3) = "30.05"
                arEintrag(0, nLast + 4) = "10.06"
                If bFronleichnam Then
                    arEintrag(0, nLast + 5) = "20.06"
                Else
                    Select Case pKanton
                        Case "ZH"
                            arEintrag(0, nLast + 5) = "15.04"
                            arEintrag(0, nLast + 6) = "09.09"
                    End Select
                End If

            Case "2020"
                arEintrag(0, nLast + 1) = "10.04"
                arEintrag(0, nLast + 2) = "13.04"
                arEintrag(0, nLast + 3) = "21.05"
                arEintrag(0, nLast + 4) = "01.06"
                If bFronleichnam Then
                    arEintrag(0, nLast + 5) = "11.06"
                Else
                    Select Case pKanton
                        Case "ZH"
                            arEintrag(0, nLast + 5) = "20.04"
                            arEintrag(0, nLast + 6) = "14.09"
                    End Select
                End If

            Case "2021"
                arEintrag(0, nLast + 1) = "02.04"
                arEintrag(0, nLast + 2) = "05.04"
                arEintrag(0, nLast + 3) = "13.05"
                arEintrag(0, nLast + 4) = "24.05"
                If bFronleichnam Then
                    arEintrag(0, nLast + 5) = "03.06"
                Else
                    Select Case pKanton
                        Case "ZH"
                            arEintrag(0, nLast + 5) = "19.04"
                            arEintrag(0, nLast + 6) = "13.09"
                    End Select
                End If

            Case "2022"
                arEintrag(0, nLast + 1) = "15.04"
                arEintrag(0, nLast + 2) = "18.04"
                arEintrag(0, nLast + 3) = "26.05"
                arEintrag(0, nLast + 4) = "06.06"
                If bFronleichnam Then
                    arEintrag(0, nLast + 5) = "16.06"
                Else
                    Select Case pKanton
                        Case "ZH"
                            arEintrag(0, nLast + 5) = "18.04"
                            arEintrag(0, nLast + 6) = "12.09"
                    End Select
                End If

            Case "2023"
                arEintrag(0, nLast + 1) = "07.04"
                arEintrag(0, nLast + 2) = "10.04"
                arEintrag(0, nLast + 3) = "18.05"
                arEintrag(0, nLast + 4) = "29.05"
                If bFronleichnam Then
                    arEintrag(0, nLast + 5) = "08.06"
                Else
                    Select Case pKanton
                        Case "ZH"
                            arEintrag(0, nLast + 5) = "17.04"
                            arEintrag(0, nLast + 6) = "11.09"
                    End Select
                End If

            Case "2024"
                arEintrag(0, nLast + 1) = "29.03"
                arEintrag(0, nLast + 2) = "01.04"
                arEintrag(0, nLast + 3) = "09.05"
                arEintrag(0, nLast + 4) = "20.05"
                If bFronleichnam Then
                    arEintrag(0, nLast + 5) = "30.05"
                Else
                    Select Case pKanton
                        Case "ZH"
                            arEintrag(0, nLast + 5) = "15.04"
                            arEintrag(0, nLast + 6) = "09.09"
                    End Select
                End If

            Case "2025"
                arEintrag(0, nLast + 1) = "18.04"
                arEintrag(0, nLast + 2) = "21.04"
                arEintrag(0, nLast + 3) = "29.05"
                arEintrag(0, nLast + 4) = "09.06"
                If bFronleichnam Then
                    arEintrag(0, nLast + 5) = "19.06"
                Else
                    Select Case pKanton
                        Case "ZH"
                            arEintrag(0, nLast + 5) = "21.04"
                            arEintrag(0, nLast + 6) = "15.09"
                    End Select
                End If

            Case "2026"
                arEintrag(0, nLast + 1) = "03.04"
                arEintrag(0, nLast + 2) = "06.04"
                arEintrag(0, nLast + 3) = "14.05"
                arEintrag(0, nLast + 4) = "25.05"
                If bFronleichnam Then
                    arEintrag(0, nLast + 5) = "04.06"
                Else
                    Select Case pKanton
                        Case "ZH"
                            arEintrag(0, nLast + 5) = "20.04"
                            arEintrag(0, nLast + 6) = "14.09"
                    End Select
                End If

            Case "2027"
                arEintrag(0, nLast + 1) = "26.03"
                arEintrag(0, nLast + 2) = "29.03"
                arEintrag(0, nLast + 3) = "06.05"
                arEintrag(0, nLast + 4) = "17.05"
                If bFronleichnam Then
                    arEintrag(0, nLast + 5) = "27.05"
                Else
                    Select Case pKanton
                        Case "ZH"
                            arEintrag(0, nLast + 5) = "19.04"
                            arEintrag(0, nLast + 6) = "13.09"
                    End Select
                End If

        End Select
        'PAS DE " GLISSEMENT " ICI...IL S'AGIT DU DEFAULT MINIMAL...ET PAS BEAUCOUP MOINS...POUR L'INSTANT
        arEintrag(1, nLast + 1) = "Karfreitag"
        arEintrag(1, nLast + 2) = "Ostermontag"
        arEintrag(1, nLast + 3) = "Auffahrt"
        arEintrag(1, nLast + 4) = "Pfingstmontag"
        ' Name slots mirror the date branches above; BE falls into neither, which fits its array
        ' being widened by four only.
        If bFronleichnam Then
            arEintrag(1, nLast + 5) = "Fronleichnam"
        Else
            Select Case pKanton
                Case "ZH"
                    arEintrag(1, nLast + 5) = "Sechseläuten"
                    arEintrag(1, nLast + 6) = "Knabenschiessen"
            End Select
        End If
        Return arEintrag
    End Function
    ''' <summary>
    ''' ID values that tell row kinds apart in SollStdDt. ALLGEMEIN and SYSTEM both hold holidays
    ''' and are both queried by GetFerienUndFeiertageSql; FERIEN and GESPERRT are the kinds that
    ''' store DATUMBIS in Item. The dummy field satisfies the Structure member rule.
    ''' </summary>
    Public Structure Typ
        Dim dummy As String
        Public Const Feiertage As String = "ALLGEMEIN"
        Public Const FeiertageOld As String = "SYSTEM"
        Public Const Ferienplan As String = "FERIEN"
        Public Const Schulfrei As String = "SCHULFREI"
        Public Const Sperrplan As String = "GESPERRT"
        Public Const Sitzungen As String = "SITZUNGEN"
    End Structure
    ''' <summary>
    ''' One SollStdDt row in editable form: dates are kept as text and the target hours as Double.
    ''' Items.Read builds it from a DataRow; Save writes it with ID and date as key.
    ''' </summary>
    Public Class Item
        Private _kalenderID As String = String.Empty
        Private _datum As String = String.Empty
        Private _datumBis As String = String.Empty
        ''' <summary>
        ''' Stored as a number; the Tagessoll property converts it to and from text.
        ''' </summary>
        Private _sollzeit As Double = 0.0 '"SOLL"
        Private _notiz As String = String.Empty
        ''' <summary>
        ''' Set only by CollectData from MDATUM and BENUTZER, so both stay Nothing for an Item not
        ''' loaded from a row.
        ''' </summary>
        Private _mutiertAm As String
        Private _mutiertDurch As String

        Public Sub New()
        End Sub
        ''' <summary>
        ''' The row must contain ID, DATUM, NOTIZ, SOLL, MDATUM and BENUTZER, plus DATUMBIS for
        ''' FERIEN and GESPERRT, as the SELECT * in Items.Read returns.
        ''' </summary>
        Friend Sub New(ByVal dr As DataRow)
            CollectData(dr)
        End Sub
        Public Property KalenderID() As String
            Get
                Return _kalenderID
            End Get
            Set(ByVal Value As String)
                _kalenderID = Value
            End Set
        End Property
        Public Property Datum() As String
            Get
                Datum = _datum
            End Get
            Set(ByVal Value As String)
                _datum = Value
            End Set
        End Property
        Public Property DatumBis() As String
            Get
                Return _datumBis
            End Get
            Set(ByVal Value As String)
                _datumBis = Value
            End Set
        End Property
        Public Property Tagessoll() As String
            Get
                ' Shown with two decimals and group separators in the current culture's number
                ' format, e.g. 8.4 gives 8.40 with a point as separator.
                Tagessoll = _sollzeit.ToString("#,##0.00")
            End Get
            Set(ByVal Value As String)
                ' Text that is not a number resets the value to 0 instead of keeping the old one
                ' or raising an error.
                _sollzeit = 0.0
                If Validation.IsDouble(Value) Then _sollzeit = Convert.ToDouble(Value)
            End Set
        End Property
        Public Property Notiz() As String
            Get
                Return _notiz
            End Get
            Set(ByVal Value As String)
                _notiz = Value
            End Set
        End Property
        Public ReadOnly Property MutiertAm() As String
            Get
                Return _mutiertAm
            End Get
        End Property
        Public ReadOnly Property MutiertDurch() As String
            Get
                Return _mutiertDurch
            End Get
        End Property

        Private Sub CollectData(ByVal dr As DataRow)
            _kalenderID = Format.ToString(dr.Item("ID"))
            _datum = Format.ToString(dr.Item("DATUM"))
            _notiz = Format.ToString(dr.Item("NOTIZ"))
            ' DATUMBIS is read only for FERIEN and GESPERRT; for other kinds _datumBis stays empty
            ' even if the column has a value, and Save does not write it.
            If _kalenderID = Kalender.Typ.Ferienplan Or _kalenderID = Kalender.Typ.Sperrplan Then
                _datumBis = Format.ToString(dr.Item("DATUMBIS"))
            End If
            ' A non-numeric SOLL leaves the target at 0.
            If Validation.IsDouble(dr.Item("SOLL")) Then _sollzeit = CDbl(dr.Item("SOLL"))
            _mutiertAm = Format.ToString(dr.Item("MDATUM"))
            _mutiertDurch = Format.ToString(dr.Item("BENUTZER"))
        End Sub
        Public Function IsAdded(ByVal connectString As String) As Boolean
            ' Save sends DATUM as dd.MM.yyyy, while this passes Datum unchanged, so both use the
            ' same key only when Datum is already in that form.
            Dim sPKey() As String = {"ID", "DATUM"}
            Dim sValue() As String = {KalenderID, Datum}
            Dim bIsAdded As Boolean = DataLayer.RowIsAdded(cTableName, sPKey, sValue, connectString, pt, False)
            Return bIsAdded
        End Function
        Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
            ' Checks run in this order and the first failing message is returned before any
            ' database access.
            If _kalenderID.Length = 0 Then Return "ID Kalender nicht definiert"
            If _datum.Length = 0 Then Return "DATUM nicht definiert"
            If Not Validation.IsDate(_datum) Then Return "DATUM nicht korrekt"
            ' Range kinds need DATUMBIS because PeriodeGesperrt and AddFerienUndFeiertageToArray
            ' expand from it; only its presence is checked here, and those readers skip rows whose
            ' DATUMBIS is not a valid date.
            If _kalenderID = Kalender.Typ.Ferienplan Or _kalenderID = Kalender.Typ.Sperrplan Then
                If _datumBis.Length = 0 Then Return "DATUMBIS nicht definiert"
            End If
            Dim datTemp As Date = Convert.ToDateTime(_datum)
            Dim sPKey() As String = {"ID", "DATUM"}
            ' The key date is normalised to dd.MM.yyyy, e.g. "5.3.2024" becomes "05.03.2024", so
            ' the same day typed two ways addresses one row.
            Dim sValue() As String = {_kalenderID, datTemp.ToString("dd.MM.yyyy")}
            Dim sFields(4) As String
            Dim sDaten(4) As String
            ' Range kinds grow both arrays to six entries so DATUMBIS is written; for other kinds
            ' that column is left out of the update list.
            If _kalenderID = Kalender.Typ.Ferienplan Or _kalenderID = Kalender.Typ.Sperrplan Then
                ReDim sFields(5)
                ReDim sDaten(5)
            End If
            sFields(0) = "SOLL"
            sFields(1) = "NOTIZ"
            sFields(2) = "JAHR"
            sFields(3) = "MONAT"
            sFields(4) = "TAG"
            If _kalenderID = Kalender.Typ.Ferienplan Or _kalenderID = Kalender.Typ.Sperrplan Then
                sFields(5) = "DATUMBIS"
            End If
            sDaten(0) = _sollzeit.ToString
            sDaten(1) = _notiz
            ' JAHR, MONAT and TAG come from the start date: 05.03.2024 gives "2024", "03", "05".
            ' Padding to two digits keeps text sorting by JAHR, MONAT, TAG chronological, and JAHR
            ' is what PeriodeGesperrt and GetFerienUndFeiertageSql filter by.
            sDaten(2) = datTemp.ToString("yyyy")
            sDaten(3) = datTemp.Month.ToString.PadLeft(2, "0"c)
            sDaten(4) = datTemp.Day.ToString.PadLeft(2, "0"c)
            If _kalenderID = Kalender.Typ.Ferienplan Or _kalenderID = Kalender.Typ.Sperrplan Then
                ' DATUMBIS is stored as entered, without the normalisation the key date gets.
                sDaten(5) = _datumBis
            End If
            ' The message from DataLayer is returned as is; SaveDefaults treats any non-empty text
            ' as a failure and stops.
            Dim rslt As DataLayer.DbOperationResult = DataLayer.UpdateRow(cTableName, sPKey, sValue, sFields, sDaten, benutzerID, connectString, pt, False, False)
            Return rslt.ErrorMessage
        End Function
        ''' <summary>
        ''' Works from its parameters, not from this Item's fields. With an empty pDatum only ID is
        ''' passed as key, so the delete matches on the calendar ID alone; otherwise ID and DATUM
        ''' are used, with pDatum passed unchanged rather than normalised as in Save.
        ''' </summary>
        Public Function Delete(ByVal pKalenderID As String, ByVal pDatum As String, ByVal connectString As String) As String
            If pKalenderID.Length = 0 Then Return "ID Kalender nicht definiert"
            Dim sPKey() As String = {"ID"}
            Dim sValue() As String = {pKalenderID}
            If pDatum.Length <> 0 Then
                ReDim Preserve sPKey(1)
                ReDim Preserve sValue(1)
                sPKey(1) = "DATUM"
                sValue(1) = pDatum
            End If
            Dim rslt As DataLayer.DbOperationResult = DataLayer.DeleteRow(cTableName, sPKey, sValue, connectString, pt)
            Return rslt.ErrorMessage
        End Function
    End Class
    ''' <summary>
    ''' Holds the Item objects loaded by Read; List can be replaced by a caller.
    ''' </summary>
    Public Class Items
        Private _Items As New ItemsCollection
        Public Property List() As ItemsCollection
            Get
                Return _Items
            End Get
            Set(ByVal Value As Karteien.Kalender.ItemsCollection)
                _Items = Value
            End Set
        End Property
        ''' <summary>
        ''' filterExpression and sortExpression go into the SQL verbatim, so callers must pass valid
        ''' SQL with their own quoting. An empty sort uses ID, JAHR; a Nothing result from GetData
        ''' leaves List unchanged.
        ''' </summary>
        Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)
            Dim sOrder As String = sortExpression
            If sOrder.Length = 0 Then sOrder = "ID, JAHR" '<< constraint of table
            Dim sSQL As String = "SELECT * FROM " & cTableName
            If filterExpression.Length <> 0 Then sSQL &= " WHERE " & filterExpression
            sSQL &= " ORDER BY " & sOrder
            Dim dt As DataTable = DataLayer.GetData(sSQL, Nothing, connectString, pt, "", Nothing)
            If Not dt Is Nothing Then
                Dim oItem As Item
                Dim dr As DataRow
                For Each dr In dt.Rows
                    oItem = New Item(dr)
                    ' Rows are appended; List is not cleared first, so a second Read adds the rows
                    ' again.
                    List.Add(oItem)
                Next
            End If
        End Sub
    End Class
    ''' <summary>
    ''' Typed wrapper over CollectionBase whose indexer casts each stored object to Item; Add is
    ''' Friend and is what Items.Read uses.
    ''' </summary>
    Public Class ItemsCollection
        Inherits CollectionBase
        Public Sub New()
        End Sub
        Default Public Property Item(ByVal index As Integer) As Kalender.Item
            Get
                Return CType(List(index), Kalender.Item)
            End Get
            Set(ByVal Value As Kalender.Item)
                List(index) = Value
            End Set
        End Property
        Friend Function Add(ByVal value As Kalender.Item) As Integer
            Return List.Add(value)
        End Function
    End Class
End Class
End Namespace
