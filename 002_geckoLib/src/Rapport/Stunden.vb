' Reads, writes and sums time bookings in the Stunden table, and works out time and money
' surcharge factors for a booked time span. The shared functions build SQL text by concatenation,
' escape embedded values with SqlText, and pass the text to DataLayer with the provider held in
' pt. The listing and summing queries and Items.Read skip rows whose LC is 'J', which is the value
' Storniere writes. Item holds one booking: Items.Read loads rows into an ItemsCollection, and
' Item.Save (called directly or through Add or AddPikett) fills defaults, asks Zeitzuschlag for
' factors when a record is being added, and writes the row keyed by ID and RESSOURCE. Zeitzuschlag
' first looks for StdZuschlag rows tied to the date on the given plan. Only when there are none
' does it use the weekday rows of the resource's yearly plan, where holidays count as Sunday.
Imports gecko.runtime
Imports gecko.runtime.DataLayer
Imports gecko.runtime.FormatValue

Namespace Rapport
''' <summary>
''' Shared query, update and surcharge functions for bookings, plus the nested Item, Items and
''' ItemsCollection types that carry booking rows in memory.
''' </summary>
Public Class Stunden
#Region "Table Structure"
    ''' <summary>
    ''' Column names of the Stunden table as constants. EINHEIT and EINHEIT1 map to the columns ME
    ''' and ME1. Save and CollectData spell the column names literally rather than using these
    ''' constants, so renaming a column means editing those places as well.
    ''' </summary>
    Public Structure DefTbl
        ''' <summary>
        ''' A Visual Basic structure must declare at least one instance field, and constants do not
        ''' count, so this field lets DefTbl compile; nothing reads it.
        ''' </summary>
        Private Dummy As String
        Public Const ID As String = "ID"
        Public Const RESSOURCE As String = "RESSOURCE"
        Public Const BEREICH As String = "BEREICH"
        Public Const KONTO As String = "KONTO"
        Public Const AUFTRAG As String = "AUFTRAG"
        Public Const KOST As String = "KOST"
        Public Const KTR As String = "KTR"
        Public Const DATUM As String = "DATUM"
        Public Const MENGE As String = "MENGE"
        Public Const EINHEIT As String = "ME"
        Public Const MENGE1 As String = "MENGE1"
        Public Const EINHEIT1 As String = "ME1"
        Public Const ANSATZ As String = "ANSATZ"
        Public Const BUCHTXT As String = "BUCHTXT"
        Public Const GENR As String = "GENR"
        Public Const GEZNR As String = "GEZNR"
        Public Const GEBEREICH As String = "GEBEREICH"
        Public Const GEACCOUNT As String = "GEACCOUNT"
        Public Const NOTIZ As String = "NOTIZ"
        Public Const QMSMELDUNGID As String = "QMSMELDUNGID"
        Public Const PROJEKT As String = "PROJEKT"
        Public Const VON As String = "VON"
        Public Const BIS As String = "BIS"
        Public Const MEHRZEIT As String = "MEHRZEIT"
        Public Const ZFAKTOR As String = "ZFAKTOR"
        Public Const GFAKTOR As String = "GFAKTOR"
        Public Const VERBUCHT As String = "VERBUCHT"
        Public Const VERRECH As String = "VERRECH"
        Public Const ABSCHLUSS As String = "ABSCHLUSS"
        Public Const OLENTRYID As String = "OLENTRYID"
        Public Const AUFTRAGBEZ As String = "AUFTRAGBEZ"
        Public Const DATSORT As String = "DATSORT"
        Public Const JAHR As String = "JAHR"
        Public Const MONAT As String = "MONAT"
        Public Const TAG As String = "TAG"
        Public Const AREAID As String = "AREAID"
        Public Const LC As String = "LC"
        Public Const BENUTZER As String = "BENUTZER"
        Public Const MDATUM As String = "MDATUM"
    End Structure
#End Region

    ''' <summary>
    ''' Table name used by Delete, Save and SaveZuschlag through DeleteRow and UpdateRow. The
    ''' hand-written SQL elsewhere in this class spells Stunden directly, so both need changing if
    ''' the table name changes.
    ''' </summary>
    Private Const cTableName As String = "Stunden"

    ''' <summary>
    ''' Flag values for the ABSCHLUSS, MEHRZEIT and VERBUCHT columns. The SQL below writes the same
    ''' literals directly (MEHRZEIT=1, VERBUCHT='J'), so changing one of these constants does not
    ''' change those statements.
    ''' </summary>
    Public Const FlagAbschluss As String = "1"
    Public Const FlagÜberzeit As String = "1"
    Public Const FlagVerbucht As String = "J"

    ''' <summary>
    ''' Provider passed to every DataLayer call in this class; all SQL text here uses SQL Server
    ''' syntax.
    ''' </summary>
    Private Shared pt As DataLayer.ProviderType = DataLayer.ProviderType.SqlServer

    ''' <summary>
    ''' Doubles every single quote so a value can sit inside a quoted SQL literal, for example it's
    ''' becomes it''s. Nothing becomes an empty string, so callers can concatenate the result
    ''' without a null check.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then
            Return ""
        End If
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns the ID of the booking whose OLENTRYID equals the given value, as
    ''' GetSingleStringValue reports it. Unlike the other queries it does not filter on LC, so it
    ''' also finds cancelled bookings.
    ''' </summary>
    Public Shared Function GetID_ByEntryID(ByVal olEntryID As String, ByVal connectString As String) As String
        Dim strSQL As String = "SELECT ID FROM Stunden"
        strSQL &= " WHERE OLENTRYID='" & SqlText(olEntryID) & "'"
        Dim strCBoxID As String = gecko.runtime.DataLayer.GetSingleStringValue(strSQL, Nothing, connectString, pt, "", Nothing)
        Return strCBoxID
    End Function


#Region "Zeitzuschlag"

    ''' <summary>
    ''' Surcharge factors for one booking: Zeit is the time factor and Geld the money factor. A pair
    ''' of zeros means no surcharge, and Save then writes MEHRZEIT "0".
    ''' </summary>
    Public Structure StundenZuschlag
        Public Zeit, Geld As Single
    End Structure

    ''' <summary>
    ''' Running totals while probing hours: the number of matched probes and the sums of the matched
    ''' rows' ZWERT and GWERT. ZeitzuschlagDurchschnitt turns these totals into factors.
    ''' </summary>
    Private Structure SumZeitzuschlag
        Public TotalHits As Integer
        Public Zeitfaktoren, Geldfaktoren As Single
    End Structure

    ''' <summary>
    ''' Computes the surcharge for a time span by probing one time point per whole hour against
    ''' StdZuschlag rows and averaging the factors of the rows that match. Date-specific rows on the
    ''' given plan win outright; otherwise weekday rows from the resource's plan for that year are
    ''' used. Each invalid or empty input returns zero factors rather than raising an error.
    ''' </summary>
    Public Shared ReadOnly Property Zeitzuschlag(
        ByVal stundenplanId As String,
        ByVal strDatum As String,
        ByVal strZeitVON As String,
        ByVal strZeitBIS As String,
        ByVal strRessource As String,
        ByVal connectString As String) As StundenZuschlag
        Get
            ' Starts at zero so that every early return below means "no surcharge".
            Dim currentZuschlag As New StundenZuschlag
            currentZuschlag.Geld = 0
            currentZuschlag.Zeit = 0

            If Not Validation.IsDate(strDatum) Then
                Return currentZuschlag
            End If

            ' Save writes "00:00" for an empty time, so a booking without a full time span never
            ' gets a surcharge.
            If (strZeitVON = "00:00" Or strZeitBIS = "00:00") Then
                Return currentZuschlag
            End If
            If (strRessource.Length = 0) Then
                Return currentZuschlag
            End If

            ' Expects "HH:mm" text with a two-digit hour, and only whole hours are probed. For
            ' 08:30–11:15, stundeVON is 8, minuteVON is "30" and anzahlStunden is 3, giving probes
            ' at 8:30, 9:30 and 10:30; the 15 minutes of BIS play no part.
            Dim stundeVON As Integer = CInt(strZeitVON.Substring(0, 2))
            Dim minuteVON As String = strZeitVON.Substring(3)
            Dim stundeBIS As Integer = CInt(strZeitBIS.Substring(0, 2))
            Dim anzahlStunden As Integer = stundeBIS - stundeVON
            Dim strJahr As String = CDate(strDatum).Year.ToString()
            Dim isLessThanOneHour As Boolean = False
            ' A zero or negative hour difference means either a span inside one hour (10:00–10:45
            ' gives 0) or one crossing midnight (22:00–02:00 gives -20). Both cases are handled as
            ' a single probe at VON.
            If anzahlStunden <= 0 Then
                isLessThanOneHour = True
            End If

            Dim strWochentagZuschlag As String = String.Empty

            Dim strTxtSQL As String
            Dim summeZuschlag As SumZeitzuschlag

            Dim aTable As DataTable
            strTxtSQL = "SELECT "
            strTxtSQL &= "StdZuschlag.VON"
            strTxtSQL &= ", StdZuschlag.BIS"
            strTxtSQL &= ", StdZuschlag.ZWERT"
            strTxtSQL &= ", StdZuschlag.GWERT"
            strTxtSQL &= " FROM StdZuschlag"
            strTxtSQL &= " WHERE StdZuschlag.STDPLAN='" & SqlText(stundenplanId) & "'"
            ' Date-specific rules: StdZuschlag rows of the given plan whose WOCHENTAGE equals the
            ' first five characters of strDatum. For a date in dd.MM.yyyy form, as the BuchDatum
            ' setter produces, that is the day and month, e.g. "24.12".
            strTxtSQL &= " AND StdZuschlag.WOCHENTAGE='" & SqlText(strDatum.Substring(0, 5)) & "'"

            aTable = DataLayer.GetData(strTxtSQL, Nothing, connectString, pt, "", Nothing)
            If (Not aTable Is Nothing) Then
                If (aTable.Rows.Count <> 0) Then
                    summeZuschlag = New SumZeitzuschlag()
                    summeZuschlag.TotalHits = 0
                    summeZuschlag.Geldfaktoren = 0
                    summeZuschlag.Zeitfaktoren = 0

                    ' The single-row branch and the loop branch do the same work. Each row is
                    ' tested at each hour probe, so several rows can match the same hour and each
                    ' match adds to TotalHits.
                    If (aTable.Rows.Count = 1) Then
                        Dim aRow As DataRow = aTable.Rows(0)
                        If (isLessThanOneHour) Then
                            summeZuschlag = AddiereZeitzuschlag(summeZuschlag, aRow, strZeitVON)
                        Else
                            ' Probe times are built as CStr(hour) & ":" & minutes, so hour 9 gives
                            ' "9:30" rather than "09:30"; CDate in AddiereZeitzuschlag parses both
                            ' forms.
                            For i As Integer = 0 To anzahlStunden - 1
                                Dim tempZeit As String = CStr(stundeVON + i) & ":" & minuteVON
                                summeZuschlag = AddiereZeitzuschlag(summeZuschlag, aRow, tempZeit)
                            Next
                        End If
                    Else
                        For Each aRow As DataRow In aTable.Rows
                            If (isLessThanOneHour) Then
                                summeZuschlag = AddiereZeitzuschlag(summeZuschlag, aRow, strZeitVON)
                            Else
                                For j As Integer = 0 To anzahlStunden - 1
                                    Dim tempZeit As String = CStr(stundeVON + j) & ":" & minuteVON
                                    summeZuschlag = AddiereZeitzuschlag(summeZuschlag, aRow, tempZeit)
                                Next
                            End If
                        Next
                    End If

                    ' Reached whenever date-specific rows exist, even if none of them matched a
                    ' probe. In that case the result stays zero and the weekday rules below are
                    ' not consulted.
                    currentZuschlag = ZeitzuschlagDurchschnitt(currentZuschlag, summeZuschlag.TotalHits, summeZuschlag.Geldfaktoren, summeZuschlag.Zeitfaktoren, anzahlStunden, isLessThanOneHour)
                    Return currentZuschlag
                End If
            End If

            ' German weekday names, because the weekday rules are found by looking for these words
            ' inside the WOCHENTAGE text.
            Dim aDayOfWeek As DayOfWeek = CDate(strDatum).DayOfWeek
            strWochentagZuschlag = ""
            If (aDayOfWeek = DayOfWeek.Monday) Then
                strWochentagZuschlag = "Montag"
            ElseIf (aDayOfWeek = DayOfWeek.Tuesday) Then
                strWochentagZuschlag = "Dienstag"
            ElseIf (aDayOfWeek = DayOfWeek.Wednesday) Then
                strWochentagZuschlag = "Mittwoch"
            ElseIf (aDayOfWeek = DayOfWeek.Thursday) Then
                strWochentagZuschlag = "Donnerstag"
            ElseIf (aDayOfWeek = DayOfWeek.Friday) Then
                strWochentagZuschlag = "Freitag"
            ElseIf (aDayOfWeek = DayOfWeek.Saturday) Then
                strWochentagZuschlag = "Samstag"
            ElseIf (aDayOfWeek = DayOfWeek.Sunday) Then
                strWochentagZuschlag = "Sonntag"
            End If
            ' Sunday needs no holiday check. On other days, a date found in the resource's holiday
            ' list for the year is priced as Sunday. The match is an exact string comparison, so
            ' the list entries must be in the same text format as strDatum.
            If (aDayOfWeek <> DayOfWeek.Sunday) Then
                Dim feiertageJahr As ArrayList = gecko.lib.Karteien.Kalender.FeiertageForRapportierung(strRessource, strJahr, connectString)
                If (Not feiertageJahr Is Nothing) Then
                    Dim feiertagIndex As Integer = feiertageJahr.IndexOf(strDatum)
                    If (feiertagIndex <> -1) Then
                        strWochentagZuschlag = "Sonntag" 'Feiertag = Sonntag
                    End If
                End If
            End If

            strTxtSQL = "SELECT "
            strTxtSQL &= "StdZuschlag.VON"
            strTxtSQL &= ", StdZuschlag.BIS"
            strTxtSQL &= ", StdZuschlag.WOCHENTAGE"
            strTxtSQL &= ", StdZuschlag.ZWERT"
            strTxtSQL &= ", StdZuschlag.GWERT"
            strTxtSQL &= " FROM StdZuschlag"
            ' Weekday rules: the plan comes from StammJahr for this resource and year, and only
            ' StdZuschlag rows whose WOCHENTAGE contains the weekday name are kept, ordered by
            ' VON.
            strTxtSQL &= " INNER JOIN StammJahr ON StdZuschlag.STDPLAN=StammJahr.STDPLAN"
            strTxtSQL &= " WHERE StammJahr.ID='" & SqlText(strRessource) & "'"
            strTxtSQL &= " AND StammJahr.JAHR='" & strJahr & "'"
            strTxtSQL &= " AND StdZuschlag.WOCHENTAGE LIKE '%" & strWochentagZuschlag & "%'"
            strTxtSQL &= " ORDER BY StdZuschlag.VON"

            aTable = DataLayer.GetData(strTxtSQL, Nothing, connectString, pt, "", Nothing)
            If (Not aTable Is Nothing) Then
                If (aTable.Rows.Count <> 0) Then
                    Dim geldfaktoren As SumZeitzuschlag
                    Dim totalHits As Integer = 0
                    Dim summeGeldFaktoren As Single = 0
                    Dim summeZeitFaktoren As Single = 0
                    ' For a span under one hour, a single probe at VON is used and totalHits is
                    ' set to 1, so ZeitzuschlagDurchschnitt passes the factor sums through
                    ' unchanged. If nothing matched, those sums are zero and the result stays
                    ' zero.
                    If (isLessThanOneHour) Then
                        geldfaktoren = AddiereZeitzuschläge(strWochentagZuschlag, strZeitVON, aTable)
                        totalHits = 1
                        summeGeldFaktoren = geldfaktoren.Geldfaktoren
                        summeZeitFaktoren = geldfaktoren.Zeitfaktoren
                    Else
                        Dim j As Integer
                        Dim tempGeldFaktoren As SumZeitzuschlag
                        ' One probe per whole hour; hits and factor sums are added up across all
                        ' hours before averaging.
                        For j = 0 To anzahlStunden - 1
                            Dim tempZeit As String = CStr(stundeVON + j) & ":" & minuteVON
                            tempGeldFaktoren = AddiereZeitzuschläge(strWochentagZuschlag, tempZeit, aTable)
                            totalHits = totalHits + tempGeldFaktoren.TotalHits
                            summeGeldFaktoren = summeGeldFaktoren + tempGeldFaktoren.Geldfaktoren
                            summeZeitFaktoren = summeZeitFaktoren + tempGeldFaktoren.Zeitfaktoren
                        Next
                    End If

                    currentZuschlag = ZeitzuschlagDurchschnitt(currentZuschlag, totalHits, summeGeldFaktoren, summeZeitFaktoren, anzahlStunden, isLessThanOneHour)

                    Return currentZuschlag
                End If
            End If

            ' Neither query returned rows, so there is no surcharge.
            Return currentZuschlag
        End Get
    End Property

    ''' <summary>
    ''' Keeps only the rows whose WOCHENTAGE text contains the weekday name (a case-sensitive
    ''' substring test) and adds their factors for a single probe time. It returns fresh totals,
    ''' which the caller adds to its own running sums.
    ''' </summary>
    Private Shared Function AddiereZeitzuschläge(
        ByVal pWochentag As String,
        ByVal pZeitVon As String,
        ByVal dt As DataTable) As SumZeitzuschlag

        Dim sumZuschlag As New SumZeitzuschlag()
        sumZuschlag.TotalHits = 0
        sumZuschlag.Geldfaktoren = 0
        sumZuschlag.Zeitfaktoren = 0

        Dim wochentage As String
        For Each aRow As DataRow In dt.Rows
            wochentage = Format.ToString(aRow("WOCHENTAGE"))
            If wochentage.IndexOf(pWochentag) <> -1 Then
                sumZuschlag = AddiereZeitzuschlag(sumZuschlag, aRow, pZeitVon)
            End If
        Next
        Return sumZuschlag
    End Function

    ''' <summary>
    ''' Adds a row's ZWERT and GWERT to the totals when the probe time falls inside the row's
    ''' VON–BIS window. The structure is passed ByVal, so callers must use the returned copy.
    ''' </summary>
    Private Shared Function AddiereZeitzuschlag(
        ByVal zuschläge As SumZeitzuschlag,
        ByVal dr As DataRow,
        ByVal pZeitVon As String) As SumZeitzuschlag

        ' CDate on a time-only string gives that time on the default date, as do the VON and BIS
        ' parses below, so every comparison here is by time of day only.
        Dim thisDate As Date = CDate(pZeitVon)

        Dim von As String = ""
        Dim bis As String = ""
        Dim wert As String
        wert = Format.ToString(dr("VON"))
        ' A row whose VON or BIS fails the time check leaves that bound empty, and the row is then
        ' ignored.
        If Validation.IsZeit(wert, False) Then
            von = wert
        End If
        wert = Format.ToString(dr("BIS"))
        If Validation.IsZeit(wert, False) Then
            bis = wert
        End If

        If (von.Length <> 0 And bis.Length <> 0) Then
            Dim vonTime As Date
            Dim bisTime As Date

            Dim isoverNight As Boolean = False

            vonTime = CDate(von)
            bisTime = CDate(bis)
            ' A window counts as overnight when the BIS hour is smaller than the VON hour. VON
            ' 22:00 to BIS 06:00 is overnight and matches probes at or after 22:00 or before
            ' 06:00. A window like 08:30–08:10 is not overnight and, because BIS is not after VON,
            ' is skipped.
            If (bisTime.Hour < vonTime.Hour) Then
                isoverNight = True
            End If

            If (bisTime > vonTime Or isoverNight) Then
                Dim isMatch As Boolean = False
                If isoverNight Then
                    If (thisDate >= vonTime Or thisDate < bisTime) Then
                        isMatch = True
                    End If
                Else
                    ' The window includes VON and excludes BIS: for 08:00–12:00 a probe at 11:30
                    ' matches but one at 12:00 does not.
                    If (thisDate >= vonTime And thisDate < bisTime) Then
                        isMatch = True
                    End If
                End If
                If isMatch Then
                    zuschläge.TotalHits = zuschläge.TotalHits + 1
                    ' ZWERT is summed as the time factor and GWERT as the money factor, each
                    ' converted with Validation.ToSingle.
                    zuschläge.Zeitfaktoren = zuschläge.Zeitfaktoren + Validation.ToSingle(dr("ZWERT"))
                    zuschläge.Geldfaktoren = zuschläge.Geldfaktoren + Validation.ToSingle(dr("GWERT"))
                End If
            End If
        End If

        Return zuschläge
    End Function

    ''' <summary>
    ''' Turns the summed factors into the factors for the whole span and writes them into the passed
    ''' StundenZuschlag, which is returned.
    ''' </summary>
    Private Shared Function ZeitzuschlagDurchschnitt(
            ByVal thisZuschlag As StundenZuschlag,
            ByVal totalHits As Integer,
            ByVal summeGeldFaktoren As Single,
            ByVal summeZeitFaktoren As Single,
            ByVal anzahlStunden As Integer,
            ByVal isLessThanOneHour As Boolean) As StundenZuschlag

        ' No probe matched, so the incoming value, zero from the caller, is returned unchanged.
        If totalHits = 0 Then
            ' None of the ZuschlagsPeriods apply
        Else
            If isLessThanOneHour Then
                thisZuschlag.Zeit = summeZeitFaktoren
                thisZuschlag.Geld = summeGeldFaktoren
            Else
                ' Every hour matched, so the plain average is used. Three hours each with ZWERT
                ' 1.5 give 4.5 / 3 = 1.5.
                If anzahlStunden = totalHits Then
                    If summeZeitFaktoren > 0 Then
                        thisZuschlag.Zeit = CSng((summeZeitFaktoren) / totalHits)
                    End If
                    If summeGeldFaktoren > 0 Then
                        thisZuschlag.Geld = CSng((summeGeldFaktoren) / totalHits)
                    End If
                Else
                    ' Only some hours matched. Unmatched hours count as time factor 1 and money
                    ' factor 0. For 4 hours with 2 hits of ZWERT 1.5 and GWERT 0.5: Zeit = ((4 −
                    ' 2) + 3) / 4 = 1.25 and Geld = 1 / 4 = 0.25. When several rows match one
                    ' hour, totalHits can exceed anzahlStunden and the same formula runs with a
                    ' negative difference. A zero sum leaves its factor at zero.
                    If anzahlStunden > 0 Then
                        If summeZeitFaktoren > 0 Then
                            Dim hoursToAdd As Single = ((anzahlStunden - totalHits) + summeZeitFaktoren)
                            thisZuschlag.Zeit = CSng(hoursToAdd / anzahlStunden)
                        End If
                        If summeGeldFaktoren > 0 Then
                            thisZuschlag.Geld = CSng((summeGeldFaktoren) / anzahlStunden)
                        End If
                    End If
                End If
            End If
        End If

        Return thisZuschlag
    End Function

#End Region

#Region "CRUD"
    ''' <summary>
    ''' Sets VERBUCHT to 'J', or to 'N' when resetBuchungsCode is true, for the booking with this ID
    ''' and resource. It returns the data layer's error message. An empty ID or resource returns a
    ''' message without touching the database.
    ''' </summary>
    Public Shared Function SetBuchungsCode(
            ByVal vBelegID As String,
            ByVal vMitarbeiterID As String,
            ByVal resetBuchungsCode As Boolean,
            ByVal connectString As String) As String

        If vBelegID.Length = 0 Then
            Return "ID Stundenbeleg nicht definiert"
        End If
        If vMitarbeiterID.Length = 0 Then
            Return "RESSOURCE Stundenbeleg nicht definiert"
        End If

        Dim strTxtSQL As String

        strTxtSQL = "UPDATE Stunden"
        If (resetBuchungsCode) Then
            strTxtSQL &= " SET VERBUCHT='N'"
        Else
            strTxtSQL &= " SET VERBUCHT='J'"
        End If
        strTxtSQL &= " WHERE ID='" & SqlText(vBelegID) & "'"
        strTxtSQL &= " AND RESSOURCE='" & SqlText(vMitarbeiterID) & "'"

        Dim result As gecko.runtime.DataLayer.DbOperationResult
        result = DataLayer.ExecuteSqlCommand(strTxtSQL, connectString, pt)

        Return result.ErrorMessage
    End Function
#End Region

    ''' <summary>
    ''' Lists one resource's active bookings for a year, optionally narrowed to a month and day, a
    ''' booking-text search, the last change date and the last changing user. Each row carries the
    ''' account name as KTOBEZ.
    ''' </summary>
    Public Shared Function GetStundenDetail(
            ByVal MitarbeiterID As String,
            ByVal buchJahr As String,
            ByVal buchMonat As String,
            ByVal buchTag As String,
            ByVal parameter As Karteien.Mandant.CurrentParameter,
            ByVal connectString As String,
            Optional ByVal pLastMutationsDatum As String = "",
            Optional ByVal pLastMutationsUser As String = "",
            Optional ByVal pSearchBuchText As String = "") As DataTable

        ' "00" stands for all months. The day filter is only applied together with a month.
        If buchMonat = "00" Then
            buchMonat = ""
        End If
        ' A change date that is not a valid date is dropped, so the filter is skipped instead of
        ' raising an error.
        If Not Validation.IsDate(pLastMutationsDatum) Then
            pLastMutationsDatum = ""
        End If

        Dim strTxtSQL As String
        strTxtSQL = "SELECT Stunden.ID"
        strTxtSQL &= ", Stunden.DATUM"
        strTxtSQL &= ", Stunden.VON"
        strTxtSQL &= ", Stunden.BIS"
        strTxtSQL &= ", Stunden.KONTO"
        strTxtSQL &= ", Stunden.AUFTRAG"
        strTxtSQL &= ", Stunden.GENR"
        strTxtSQL &= ", Stunden.MENGE"
        strTxtSQL &= ", Stunden.ANSATZ"
        strTxtSQL &= ", Stunden.BUCHTXT"
        strTxtSQL &= ", Stunden.MEHRZEIT"
        strTxtSQL &= ", Stunden.ABSCHLUSS"
        strTxtSQL &= ", Stunden.VERBUCHT"
        strTxtSQL &= ", Stunden.DATSORT"
        strTxtSQL &= ", Stunden.BEREICH"
        strTxtSQL &= ", Stunden.PROJEKT"
        strTxtSQL &= ", Stunden.KOST"
        strTxtSQL &= ", Stunden.KTR"
        strTxtSQL &= ", Stunden.MDATUM"
        strTxtSQL &= ", Stunden.BENUTZER"
        strTxtSQL &= ", Stamm.BEZ AS KTOBEZ"
        strTxtSQL &= " FROM Stunden"
        ' The inner join to Stamm with TYP 'K' drops bookings that have no matching account row
        ' for their BEREICH and KONTO.
        strTxtSQL &= " INNER JOIN Stamm ON (Stunden.BEREICH=Stamm.BEREICH"
        strTxtSQL &= " AND Stunden.KONTO=Stamm.ID"
        strTxtSQL &= " AND Stamm.TYP='K')"
        strTxtSQL &= " WHERE Stunden.LC<>'J'"
        strTxtSQL &= " AND Stunden.RESSOURCE='" & SqlText(MitarbeiterID) & "'"
        strTxtSQL &= " AND Stunden.JAHR='" & SqlText(buchJahr) & "'"
        If buchMonat.Length <> 0 Then
            strTxtSQL &= " AND Stunden.MONAT='" & SqlText(buchMonat) & "'"
            If buchTag.Length <> 0 Then
                strTxtSQL &= " AND Stunden.TAG='" & SqlText(buchTag) & "'"
            End If
        End If
        If pSearchBuchText.Length <> 0 Then
            ' The search helper's result is appended right after the column name, so it must
            ' supply its own comparison operator.
            Dim strLike As String = gecko.lib.Data.Db.CreateSearchLike(pSearchBuchText)
            strTxtSQL &= " AND Stunden.BUCHTXT " & strLike
        End If
        If pLastMutationsDatum.Length <> 0 Then
            strTxtSQL &= " AND Stunden.MDATUM='" & SqlText(pLastMutationsDatum) & "'"
        End If
        If pLastMutationsUser.Length <> 0 Then
            strTxtSQL &= " AND Stunden.BENUTZER='" & SqlText(pLastMutationsUser) & "'"
        End If
        ' DATSORT holds yyyy.MM.dd text, so sorting it as text gives chronological order, with VON
        ' breaking ties within a day.
        strTxtSQL &= " ORDER BY Stunden.DATSORT, Stunden.VON"

        Dim aTable As DataTable
        aTable = DataLayer.GetData(strTxtSQL, Nothing, connectString, pt, "", Nothing)

        Return aTable
    End Function

    ''' <summary>
    ''' Sums booked hours per year, month and account VCODE for one resource, leaving out surcharge
    ''' rows and unpaid accounts.
    ''' </summary>
    Public Shared Function GetStundenSummeIST(
            ByVal MitarbeiterID As String,
            ByVal buchJahr As String,
            ByVal parameter As Karteien.Mandant.CurrentParameter,
            ByVal onlyThisYear As Boolean,
            ByVal connectString As String) As DataTable

        Dim strTxtSQL As String

        strTxtSQL = ""
        strTxtSQL &= "SELECT Stunden.JAHR, Stunden.MONAT,"
        strTxtSQL &= " Stamm.VCODE, SUM(Stunden.MENGE) As IST"
        strTxtSQL &= " FROM Stunden"
        strTxtSQL &= " INNER JOIN Stamm ON (Stunden.BEREICH=Stamm.BEREICH"
        strTxtSQL &= " AND Stunden.KONTO=Stamm.ID"
        strTxtSQL &= " AND Stamm.TYP='K')"
        strTxtSQL &= " WHERE Stunden.LC<>'J'"
        strTxtSQL &= " AND Stunden.RESSOURCE='" & SqlText(MitarbeiterID) & "'"
        If onlyThisYear Then
            strTxtSQL &= " AND Stunden.JAHR='" & SqlText(buchJahr) & "'"
        Else
            ' JAHR is compared as text; with four-digit years "<=" gives every year up to and
            ' including buchJahr.
            strTxtSQL &= " AND Stunden.JAHR<='" & SqlText(buchJahr) & "'"
        End If
        ' Rows with MEHRZEIT=1 are left out here; GetStundenSummeÜberzeit reports them instead.
        strTxtSQL &= " And Stunden.MEHRZEIT<>1"

        If parameter.RappRangeKtoNichtBezahlt.Length <> 0 Then
            ' RappRangeKtoNichtBezahlt is appended verbatim, so it must be a complete SQL list
            ' such as ('A','B'). Those accounts are reported by GetStundenNichtBezahlt instead.
            strTxtSQL &= " And Stunden.KONTO Not In " & parameter.RappRangeKtoNichtBezahlt
        End If
        strTxtSQL &= " Group By Stunden.JAHR, Stunden.MONAT, Stamm.VCODE"
        strTxtSQL &= " Order By Stunden.JAHR, Stunden.MONAT Asc"

        Dim aTable As DataTable
        aTable = DataLayer.GetData(strTxtSQL, Nothing, connectString, pt, "", Nothing)

        Return aTable
    End Function

    ''' <summary>
    ''' Total hours of one resource for a month, or, when getKumuliert is set, for January up to the
    ''' end of the month before. Surcharge rows, unpaid accounts and cancelled rows are left out.
    ''' </summary>
    Public Shared Function TotalHrs(
            ByVal mitarbeiterID As String,
            ByVal year As Integer, ByVal month As Integer, ByVal getKumuliert As Boolean,
            ByVal parameter As Karteien.Mandant.CurrentParameter,
            ByVal connectString As String) As Single

        Dim total As Single = 0

        ' Month window: for month 4 it runs from the 1st to DaysInMonth, which is 30.
        Dim dtmVon As Date = New Date(year, month, 1)
        Dim dtmBis As Date = New Date(year, month, System.DateTime.DaysInMonth(year, month))
        ' For month 4 cumulative, the window runs from 1 January to the last day of March. Month 1
        ' has no earlier month, so the window stays on January itself.
        If getKumuliert And month > 1 Then
            dtmVon = New Date(year, 1, 1)
            dtmBis = New Date(year, month - 1, System.DateTime.DaysInMonth(year, month - 1))
        End If

        Dim strTxtSQL As String
        strTxtSQL = "SELECT SUM (MENGE) AS TOTAL"
        strTxtSQL &= " FROM Stunden"
        strTxtSQL &= " WHERE RESSOURCE='" & SqlText(mitarbeiterID) & "'"
        ' Bounds use the same yyyy.MM.dd text that Save writes to DATSORT, so text comparison
        ' matches date order.
        strTxtSQL &= " AND DATSORT>='" & dtmVon.ToString("yyyy.MM.dd") & "'"
        strTxtSQL &= " AND DATSORT<='" & dtmBis.ToString("yyyy.MM.dd") & "'"
        strTxtSQL &= " AND MEHRZEIT<>1"

        If parameter.RappRangeKtoNichtBezahlt.Length <> 0 Then
            strTxtSQL &= " AND KONTO NOT IN " & parameter.RappRangeKtoNichtBezahlt
        End If
        strTxtSQL &= " AND LC<>'J'"

        Dim strTotal As String
        strTotal = DataLayer.GetSingleStringValue(strTxtSQL, Nothing, connectString, pt, "", Nothing)

        ' An empty result or "0" gives 0. Other text is converted with the current culture's
        ' number format.
        If (strTotal.Length <> 0 And strTotal <> "0") Then
            total = Convert.ToSingle(strTotal)
        End If

        Return total
    End Function

    ''' <summary>
    ''' Sums hours of surcharge rows (MEHRZEIT=1) per year, month and time factor for one resource.
    ''' </summary>
    Public Shared Function GetStundenSummeÜberzeit(
            ByVal MitarbeiterID As String,
            ByVal buchJahr As String,
            ByVal parameter As Karteien.Mandant.CurrentParameter,
            ByVal onlyThisYear As Boolean,
            ByVal connectString As String) As DataTable

        Dim strTxtSQL As String

        strTxtSQL = "Select Stunden.JAHR, Stunden.MONAT, Stunden.ZFAKTOR,"
        strTxtSQL &= " SUM(Stunden.MENGE) As IST"
        strTxtSQL &= " From Stunden"
        strTxtSQL &= " Where Stunden.RESSOURCE='" & SqlText(MitarbeiterID) & "'"
        strTxtSQL &= " And Stunden.LC<>'J'"
        If onlyThisYear Then
            strTxtSQL &= " And Stunden.JAHR='" & SqlText(buchJahr) & "'"
        Else
            strTxtSQL &= " And Stunden.JAHR<='" & SqlText(buchJahr) & "'"
        End If
        strTxtSQL &= " And Stunden.MEHRZEIT=1"
        ' Grouping by ZFAKTOR keeps the hours for each factor apart, so the caller can weight
        ' them. This query has no Stamm join and no unpaid-account filter, unlike
        ' GetStundenSummeIST.
        strTxtSQL &= " Group By Stunden.JAHR, Stunden.MONAT, Stunden.ZFAKTOR"
        strTxtSQL &= " Order By Stunden.JAHR, Stunden.MONAT Asc"

        Dim aTable As DataTable
        aTable = DataLayer.GetData(strTxtSQL, Nothing, connectString, pt, "", Nothing)

        Return aTable
    End Function

    ''' <summary>
    ''' Counterpart of GetStundenSummeIST for the accounts listed in RappRangeKtoNichtBezahlt. It
    ''' returns Nothing, not an empty table, when no such list is configured, so callers must check
    ''' before use.
    ''' </summary>
    Public Shared Function GetStundenNichtBezahlt(
            ByVal MitarbeiterID As String,
            ByVal buchJahr As String,
            ByVal parameter As Karteien.Mandant.CurrentParameter,
            ByVal onlyThisYear As Boolean,
            ByVal connectString As String) As DataTable

        If parameter.RappRangeKtoNichtBezahlt.Length = 0 Then
            Return Nothing
        End If

        Dim strTxtSQL As String
        strTxtSQL = ""
        strTxtSQL &= "SELECT Stunden.JAHR, Stunden.MONAT,"
        strTxtSQL &= " Stamm.VCODE, SUM(Stunden.MENGE) As IST"
        strTxtSQL &= " FROM Stunden"
        strTxtSQL &= " INNER JOIN Stamm ON (Stunden.BEREICH=Stamm.BEREICH"
        strTxtSQL &= " AND Stunden.KONTO=Stamm.ID"
        strTxtSQL &= " AND Stamm.TYP='K')"
        strTxtSQL &= " WHERE Stunden.LC<>'J'"
        strTxtSQL &= " AND Stunden.RESSOURCE='" & SqlText(MitarbeiterID) & "'"
        If onlyThisYear Then
            strTxtSQL &= " AND Stunden.JAHR='" & SqlText(buchJahr) & "'"
        Else
            strTxtSQL &= " AND Stunden.JAHR<='" & SqlText(buchJahr) & "'"
        End If

        strTxtSQL &= " And Stunden.MEHRZEIT<>1"

        ' The configured text is appended verbatim as the IN list, the same string
        ' GetStundenSummeIST uses with NOT IN.
        strTxtSQL &= " And Stunden.KONTO In " & parameter.RappRangeKtoNichtBezahlt
        strTxtSQL &= " Group By Stunden.JAHR, Stunden.MONAT, Stamm.VCODE"
        strTxtSQL &= " Order By Stunden.JAHR, Stunden.MONAT Asc"

        Dim aTable As DataTable
        aTable = DataLayer.GetData(strTxtSQL, Nothing, connectString, pt, "", Nothing)

        Return aTable
    End Function

    ''' <summary>
    ''' Copies one booking under a new ID by loading it and saving it again with only BelegID
    ''' changed.
    ''' </summary>
    Public Shared Function Copy(
            ByVal strID_OLD As String,
            ByVal strID_New As String,
            ByVal benutzerLogin As String,
            ByVal connectString As String) As String()

        ' Result pair: element 0 holds a short message and element 1 the data layer's detail. Both
        ' empty means the copy was saved.
        Dim results(1) As String
        results(0) = ""
        results(1) = ""

        If strID_OLD.Length = 0 Then
            results(0) = "ID Stundenbeleg OLD nicht definiert."
            Return results
        End If
        If strID_New.Length = 0 Then
            results(0) = "ID Stundenbeleg NEW nicht definiert."
            Return results
        End If

        Dim aCol As New Stunden.Items()
        Dim strSqlWhere As String = "Stunden.ID='" & SqlText(strID_OLD) & "'"
        ' When GetData returns Nothing, Read adds no items and leaves List empty, so such a
        ' failure shows up in the count check below.
        aCol.Read(strSqlWhere, "", connectString)
        If aCol.List Is Nothing Then
            results(0) = "iDataReader konnte nicht erstellt werden. Aktion abgebrochen."
            Return results
        End If
        If aCol.List.Count <> 1 Then
            results(0) = "Objekt nicht eindeutig. Aktion abgebrochen."
            Return results
        End If

        ' The new Item is replaced at once by the loaded object, so the copy carries every loaded
        ' field. Because that object came from a DataRow, _addRecord is False, and Save keeps its
        ' ZFAKTOR and GFAKTOR instead of recomputing the surcharge.
        Dim newItem As New Stunden.Item
        newItem = aCol.List(0)
        newItem.BelegID = strID_New
        Dim msg As String = newItem.Save(benutzerLogin, connectString, "")
        If msg.Length <> 0 Then
            results(0) = "Stundenbeleg konnte nicht kopiert werden."
            results(1) = msg
        End If

        Return results
    End Function

    ''' <summary>
    ''' Physically removes the row with this ID and resource through DeleteRow. Storniere, by
    ''' contrast, keeps the row and only marks it.
    ''' </summary>
    Public Shared Function Delete(
            ByVal vBelegID As String, ByVal vMitarbeiterID As String,
            ByVal connectString As String) As String()

        Dim results(1) As String
        results(0) = ""
        results(1) = ""

        If vBelegID.Length = 0 Then
            results(0) = "ID Stundenbeleg nicht definiert."
            Return results
        End If
        If vMitarbeiterID.Length = 0 Then
            results(0) = "RESSOURCE Stundenbeleg nicht definiert."
            Return results
        End If

        ' Parallel arrays: ids holds the key column names and vals the matching values, index for
        ' index.
        Dim ids(1), vals(1) As String
        ids(0) = "ID"
        ids(1) = "RESSOURCE"
        vals(0) = vBelegID
        vals(1) = vMitarbeiterID

        Dim result As DataLayer.DbOperationResult
        result = DataLayer.DeleteRow(cTableName, ids, vals, connectString, pt)
        If result.ErrorMessage.Length <> 0 Then
            results(0) = "Stundenbeleg konnte in der Datenbank nicht gelöscht werden."
            results(1) = result.ErrorMessage
        End If

        Return results
    End Function

    ''' <summary>
    ''' Cancels a booking by setting LC to 'J'. The row stays in the table but drops out of every
    ''' query in this class except GetID_ByEntryID.
    ''' </summary>
    Public Shared Function Storniere(
            ByVal vBelegID As String,
            ByVal vMitarbeiterID As String,
            ByVal connectString As String) As String

        If vBelegID.Length = 0 Then
            Return "ID nicht definiert"
        End If
        If vMitarbeiterID.Length = 0 Then
            Return "RESSOURCE nicht definiert"
        End If

        Dim strTxtSQL As String
        strTxtSQL = "UPDATE Stunden"
        strTxtSQL &= " SET LC='J'"

        strTxtSQL &= " WHERE ID='" & SqlText(vBelegID) & "'"
        strTxtSQL &= " AND RESSOURCE='" & SqlText(vMitarbeiterID) & "'"

        Dim errorMessage As String
        Dim result As gecko.runtime.DataLayer.DbOperationResult
        result = DataLayer.ExecuteSqlCommand(strTxtSQL, connectString, pt)

        errorMessage = result.ErrorMessage

        Return errorMessage
    End Function


#Region "Daten"

    ''' <summary>
    ''' One booking row. Text fields left empty are filled with "-" or "N" by Save. Numeric fields
    ''' are Singles exposed as formatted strings.
    ''' </summary>
    Public Class Item

        ''' <summary>
        ''' When True, Save computes surcharge factors for a new record. Add and AddPikett set it,
        ''' and so does Save when it generates an ID; no shown code sets it back to False, so a
        ''' later Save on the same object recomputes again.
        ''' </summary>
        Private _addRecord As Boolean = False
        ''' <summary>
        ''' Set by Add; when True, Save keeps the factors already on the item instead of calling
        ''' Zeitzuschlag.
        ''' </summary>
        Private _readStundenZuschlagFromOriginalBeleg As Boolean = False
        Private _id As String = String.Empty
        Private _ressource As String = String.Empty
        Private _bereich As String = String.Empty
        Private _konto As String = String.Empty
        Private _buchdatum As String = String.Empty
        Private _auftrag As String = String.Empty
        Private _auftragbez As String = String.Empty
        Private _projekt As String = String.Empty
        Private _kostenstelle As String = String.Empty
        Private _kostenträger As String = String.Empty
        Private _geschäftsID As String = String.Empty
        Private _geschäftsZNR As String = String.Empty
        Private _geschäftsBEREICH As String = String.Empty
        Private _geschäftsACCOUNT As String = String.Empty
        Private _qmsMeldungID As String = String.Empty
        ''' <summary>
        ''' Unit defaults to "Std", and Save restores it if it has been cleared.
        ''' </summary>
        Private _me As String = "Std"
        Private _menge As Single = 0
        Private _ZeitVon As String = String.Empty
        Private _ZeitBis As String = String.Empty
        Private _ansatz As Single = 0
        Private _buchtext As String = String.Empty

        Private _menge1 As Single = 0
        Private _me1 As String = String.Empty
        Private _notiz As String = String.Empty
        Private _olEntryID As String = String.Empty
        Private _verrechnung As String = String.Empty
        Private _verbucht As String = String.Empty
        ''' <summary>
        ''' Mirrors MEHRZEIT = "1" at load time. Only CollectData sets it, so Save does not change
        ''' it.
        ''' </summary>
        Private _hatÜberzeitZuschlag As Boolean = False
        Private _zeitFaktor As Single = 0
        Private _geldFaktor As Single = 0
        Private _jahr As String
        Private _monat As String
        Private _tag As String
        Private _datsort As String
        Private _mutiertAm As String
        Private _mutiertDurch As String

        Public Property BelegID() As String
            Get
                Return _id
            End Get
            Set(ByVal Value As String)
                _id = Value
            End Set
        End Property

        Public Property BereichID() As String
            Get
                Return _bereich
            End Get
            Set(ByVal Value As String)
                _bereich = Value
            End Set
        End Property

        ''' <summary>
        ''' The setter stores valid dates as dd.MM.yyyy and anything else as "-". A value loaded by
        ''' CollectData bypasses this setter and keeps the database text as it is.
        ''' </summary>
        Public Property BuchDatum() As String
            Get
                Return _buchdatum
            End Get
            Set(ByVal Value As String)
                If Validation.IsDate(Value) Then
                    _buchdatum = Convert.ToDateTime(Value).ToString("dd.MM.yyyy")
                Else
                    _buchdatum = "-"
                End If
            End Set
        End Property

        Public Property BuchText() As String
            Get
                Return _buchtext
            End Get
            Set(ByVal Value As String)
                _buchtext = Value
            End Set
        End Property

        Public Property RessourceID() As String
            Get
                Return _ressource
            End Get
            Set(ByVal Value As String)
                _ressource = Value
            End Set
        End Property

        Public Property KontoID() As String
            Get
                Return _konto
            End Get
            Set(ByVal Value As String)
                _konto = Value
            End Set
        End Property

        Public Property AuftragID() As String
            Get
                Return _auftrag
            End Get
            Set(ByVal Value As String)
                _auftrag = Value
            End Set
        End Property

        Public Property AuftragBEZ() As String
            Get
                Return _auftragbez
            End Get
            Set(ByVal Value As String)
                _auftragbez = Value
            End Set
        End Property


        Public Property ProjektID() As String
            Get
                Return _projekt
            End Get
            Set(ByVal Value As String)
                _projekt = Value
            End Set
        End Property

        Public Property KostenstelleID() As String
            Get
                Return _kostenstelle
            End Get
            Set(ByVal Value As String)
                _kostenstelle = Value
            End Set
        End Property

        Public Property KostenträgerID() As String
            Get
                Return _kostenträger
            End Get
            Set(ByVal Value As String)
                _kostenträger = Value
            End Set
        End Property

        Public Property GeschäftsID() As String
            Get
                Return _geschäftsID
            End Get
            Set(ByVal Value As String)
                _geschäftsID = Value
            End Set
        End Property

        Public Property GeschäftsZNr() As String
            Get
                Return _geschäftsZNR
            End Get
            Set(ByVal Value As String)
                _geschäftsZNR = Value
            End Set
        End Property

        Public Property GeschäftsBEREICH() As String
            Get
                Return _geschäftsBEREICH
            End Get
            Set(ByVal Value As String)
                _geschäftsBEREICH = Value
            End Set
        End Property

        Public Property GeschäftsACCOUNT() As String
            Get
                Return _geschäftsACCOUNT
            End Get
            Set(ByVal Value As String)
                _geschäftsACCOUNT = Value
            End Set
        End Property

        Public Property Einheit() As String
            Get
                Return _me
            End Get
            Set(ByVal Value As String)
                _me = Value
            End Set
        End Property

        ''' <summary>
        ''' The getter formats with a group separator for display, while Save writes the raw
        ''' _menge.ToString. Non-numeric input to the setter gives 0.
        ''' </summary>
        Public Property Menge() As String
            Get
                Return _menge.ToString("#,##0.00")
            End Get
            Set(ByVal Value As String)
                _menge = 0
                If Validation.IsSingle(Value) Then
                    _menge = Convert.ToSingle(Value)
                End If
            End Set
        End Property

        Public Property ZeitVon() As String
            Get
                Return _ZeitVon
            End Get
            Set(ByVal Value As String)
                _ZeitVon = Value
            End Set
        End Property

        Public Property ZeitBis() As String
            Get
                Return _ZeitBis
            End Get
            Set(ByVal Value As String)
                _ZeitBis = Value
            End Set
        End Property

        Public ReadOnly Property HatÜberzeitZuschlag() As Boolean
            Get
                Return _hatÜberzeitZuschlag
            End Get
        End Property

        ''' <summary>
        ''' FaktorZeit and FaktorGeld follow the same pattern. Factors set here survive Save only
        ''' for an existing record or when Add was told to keep them; otherwise Zeitzuschlag
        ''' replaces them.
        ''' </summary>
        Public Property FaktorZeit() As String
            Get
                Return _zeitFaktor.ToString("#,##0.00")
            End Get
            Set(ByVal Value As String)
                _zeitFaktor = 0
                If Validation.IsSingle(Value) Then
                    _zeitFaktor = Convert.ToSingle(Value)
                End If
            End Set
        End Property

        Public Property FaktorGeld() As String
            Get
                Return _geldFaktor.ToString("#,##0.00")
            End Get
            Set(ByVal Value As String)
                _geldFaktor = 0
                If Validation.IsSingle(Value) Then
                    _geldFaktor = Convert.ToSingle(Value)
                End If
            End Set
        End Property

        Public Property Ansatz() As String
            Get
                Return _ansatz.ToString("#,##0.00")
            End Get
            Set(ByVal Value As String)
                _ansatz = 0
                If Validation.IsSingle(Value) Then
                    _ansatz = Convert.ToSingle(Value)
                End If
            End Set
        End Property

        Public Property Einheit1() As String
            Get
                Return _me1
            End Get
            Set(ByVal Value As String)
                _me1 = Value
            End Set
        End Property

        Public Property Menge1() As String
            Get
                Return _menge1.ToString("#,##0.00")
            End Get
            Set(ByVal Value As String)
                _menge1 = 0
                If Validation.IsSingle(Value) Then
                    _menge1 = Convert.ToSingle(Value)
                End If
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

        Public Property olEntryID() As String
            Get
                Return _olEntryID
            End Get
            Set(ByVal Value As String)
                _olEntryID = Value
            End Set
        End Property

        Public Property QmsMeldung_ID() As String
            Get
                Return _qmsMeldungID
            End Get
            Set(ByVal Value As String)
                _qmsMeldungID = Value
            End Set
        End Property

        Public Property Verrechnung() As String
            Get
                Return _verrechnung
            End Get
            Set(ByVal Value As String)
                _verrechnung = Value
            End Set
        End Property

        Public Property Verbucht() As String
            Get
                Return _verbucht
            End Get
            Set(ByVal Value As String)
                _verbucht = Value
            End Set
        End Property

        Public Property MutiertAm() As String
            Get
                Return _mutiertAm
            End Get
            Set(ByVal Value As String)
                _mutiertAm = Value
            End Set
        End Property

        Public Property MutiertDurch() As String
            Get
                Return _mutiertDurch
            End Get
            Set(ByVal Value As String)
                _mutiertDurch = Value
            End Set
        End Property

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Used by Items.Read to build an item from a table row.
        ''' </summary>
        Friend Sub New(ByVal dr As DataRow)
            CollectData(dr)
        End Sub

        ''' <summary>
        ''' Needs every column read below to be present in the row; Read selects all columns, and
        ''' the DataRow indexer raises an error for an unknown column name. VERBUCHT and VERRECH are
        ''' upper-cased so they compare with "J" and "N".
        ''' </summary>
        Private Sub CollectData(ByVal dr As DataRow)
            _id = Format.ToString(dr("ID"))
            _ressource = Format.ToString(dr("RESSOURCE"))
            _konto = Format.ToString(dr("KONTO"))
            _bereich = Format.ToString(dr("BEREICH"))
            _auftrag = Format.ToString(dr("AUFTRAG"))
            _projekt = Format.ToString(dr("PROJEKT"))
            _kostenstelle = Format.ToString(dr("KOST"))
            _kostenträger = Format.ToString(dr("KTR"))
            _geschäftsID = Format.ToString(dr("GENR"))
            _geschäftsZNR = Format.ToString(dr("GEZNR"))
            _geschäftsBEREICH = Format.ToString(dr("GEBEREICH"))
            _geschäftsACCOUNT = Format.ToString(dr("GEACCOUNT"))
            _buchdatum = Format.ToString(dr("DATUM"))
            _menge = Validation.ToSingle(dr("MENGE"))
            _ZeitVon = Format.ToString(dr("VON"))
            _ZeitBis = Format.ToString(dr("BIS"))
            _me = Format.ToString(dr("ME"))
            _ansatz = Validation.ToSingle(dr("ANSATZ"))
            _buchtext = Format.ToString(dr("BUCHTXT"))
            _notiz = Format.ToString(dr("NOTIZ"))
            _verbucht = Format.ToString(dr("VERBUCHT")).ToUpper
            _verrechnung = Format.ToString(dr("VERRECH")).ToUpper
            _menge1 = Validation.ToSingle(dr("MENGE1"))
            _me1 = Format.ToString(dr("ME1"))
            _olEntryID = Format.ToString(dr("OLENTRYID"))
            _qmsMeldungID = Format.ToString(dr("QMSMELDUNGID"))
            _auftragbez = Format.ToString(dr("AUFTRAGBEZ"))
            _zeitFaktor = Validation.ToSingle(dr("ZFAKTOR"))
            _geldFaktor = Validation.ToSingle(dr("GFAKTOR"))
            ' Only ever set to True here; a new instance starts False.
            If Format.ToString(dr("MEHRZEIT")) = "1" Then
                _hatÜberzeitZuschlag = True
            End If
            _mutiertAm = Format.ToString(dr("MDATUM"))
            _mutiertDurch = Format.ToString(dr("BENUTZER"))
        End Sub

        ''' <summary>
        ''' Saves the item as a new record and then marks it as an overtime row with MEHRZEIT=1 and
        ''' both factors set to 1. It returns the first error message met, or an empty string.
        ''' </summary>
        Public Function AddPikett(
                ByVal benutzerID As String,
                ByVal connectString As String) As String

            _addRecord = True
            Dim msg As String = Save(benutzerID, connectString, "")
            If msg.Length <> 0 Then
                Return msg
            End If

            ' After a successful Save, _id is not empty, because Save assigns a GUID when none was
            ' given.
            If _id.Length <> 0 Then
                ' For an item built in code this flag is False, so the update always runs. The
                ' in-memory factor fields are not updated to the values written.
                If Not _hatÜberzeitZuschlag Then
                    Dim strTxtSQL As String
                    Dim result As gecko.runtime.DataLayer.DbOperationResult

                    strTxtSQL = "UPDATE Stunden"
                    strTxtSQL &= " SET MEHRZEIT=1"
                    strTxtSQL &= ", GFAKTOR=1"
                    strTxtSQL &= ", ZFAKTOR=1"
                    strTxtSQL &= " WHERE ID='" & SqlText(_id) & "'"
                    strTxtSQL &= " AND RESSOURCE='" & SqlText(_ressource) & "'"
                    result = DataLayer.ExecuteSqlCommand(strTxtSQL, connectString, pt)
                    If (result.ErrorMessage.Length <> 0) Then
                        Return result.ErrorMessage
                    End If
                End If
            End If

            Return String.Empty
        End Function

        ''' <summary>
        ''' Saves the item as a new record. The stundenplanId selects the date-specific surcharge
        ''' rules, and getStundenzuschlagFromBeleg keeps factors already on the item instead of
        ''' recomputing them.
        ''' </summary>
        Public Function Add(ByVal benutzerID As String, ByVal connectString As String, ByVal stundenplanId As String, Optional ByVal getStundenzuschlagFromBeleg As Boolean = False) As String
            _addRecord = True
            _readStundenZuschlagFromOriginalBeleg = getStundenzuschlagFromBeleg
            Dim errorMessage As String = Save(benutzerID, connectString, stundenplanId)
            Return errorMessage
        End Function

        ''' <summary>
        ''' Validates and normalises the fields, decides the surcharge factors, and writes the row
        ''' through UpdateRow keyed by ID and RESSOURCE. It returns the first validation message or
        ''' the data layer's error message.
        ''' </summary>
        Public Function Save(ByVal benutzerID As String, ByVal connectString As String, Optional ByVal stundenplanId As String = "") As String
            ' Required fields are checked before any field is changed, so a rejected call leaves
            ' the item untouched.
            If _bereich.Length = 0 Then
                Return "BEREICH nicht definiert"
            End If
            If _ressource.Length = 0 Then
                Return "RESSOURCE nicht definiert"
            End If
            If _konto.Length = 0 Then
                Return "KONTO nicht definiert"
            End If
            If Not Validation.IsDate(_buchdatum) Then
                Return "DATUM nicht definiert"
            End If

            ' The parsed date feeds the derived columns DATSORT, JAHR, MONAT and TAG below.
            Dim datum As Date = CDate(_buchdatum)

            ' An ID that is empty, "-" or "--" counts as missing. A new GUID is generated, the
            ' item is marked for adding, and an ID longer than 40 characters is rejected.
            If _id.Length = 0 Or _id = "-" Or _id = "--" Then
                _addRecord = True
                _id = FormatValue.NewGUID()
                If _id.Length = 0 Then
                    Return "ID konnte nicht vergeben werden."
                End If
                If _id.Length > 40 Then
                    Return "ID länger als 40 Zeichen."
                End If
            End If
            ' Empty text fields are stored as "-". An empty GENR also overwrites GEZNR and
            ' GEBEREICH with "-", even if they held values.
            If _kostenstelle.Length = 0 Then
                _kostenstelle = "-"
            End If
            If _kostenträger.Length = 0 Then
                _kostenträger = "-"
            End If
            If _projekt.Length = 0 Then
                _projekt = "-"
            End If
            If _auftrag.Length = 0 Then
                _auftrag = "-"
            End If
            If _geschäftsID.Length = 0 Then
                _geschäftsID = "-"
                _geschäftsZNR = "-"
                _geschäftsBEREICH = "-"
            End If
            If _geschäftsACCOUNT.Length = 0 Then
                _geschäftsACCOUNT = "-"
            End If

            If _buchtext.Length = 0 Then
                _buchtext = "-"
            End If
            If _notiz.Length = 0 Then
                _notiz = "-"
            End If
            ' Settlement and booking flags default to "N", i.e. not settled and not posted.
            If _verrechnung.Length = 0 Then
                _verrechnung = "N"
            End If
            If _verbucht.Length = 0 Then
                _verbucht = "N"
            End If
            If _auftragbez.Length = 0 Then
                _auftragbez = "-"
            End If
            If _me.Length = 0 Then
                _me = "Std"
            End If

            If _me1.Length = 0 Then
                _me1 = "-"
            End If
            If _olEntryID.Length = 0 Then
                _olEntryID = "-"
            End If
            If _qmsMeldungID.Length = 0 Then
                _qmsMeldungID = "-"
            End If
            ' Times are normalised with Format.Zeit. An empty time becomes "00:00", which
            ' Zeitzuschlag treats as having no span.
            If _ZeitVon.Length = 0 Then
                _ZeitVon = "00:00"
            Else
                _ZeitVon = Format.Zeit(_ZeitVon)
            End If
            If _ZeitBis.Length = 0 Then
                _ZeitBis = "00:00"
            Else
                _ZeitBis = Format.Zeit(_ZeitBis)
            End If

            ' MEHRZEIT is "1" when either factor is non-zero and "0" when both are zero.
            Dim strStundenZuschlag As String = "1"
            If (_zeitFaktor = 0 And _geldFaktor = 0) Then
                strStundenZuschlag = "0"
                _zeitFaktor = 0
                _geldFaktor = 0
            Else
                ' there is a StundenZuschlag
            End If

            ' When adding without keeping the item's factors, Zeitzuschlag decides both factors
            ' and MEHRZEIT, overriding any values set through FaktorZeit or FaktorGeld.
            If (_addRecord) Then
                If (_readStundenZuschlagFromOriginalBeleg) Then
                    ' copy the StundenZuschlag from the original Beleg (Rapportierungszentrum_Stunden)
                Else
                    Dim zeitzuschlag As StundenZuschlag = Stunden.Zeitzuschlag(stundenplanId, _buchdatum, _ZeitVon, _ZeitBis, _ressource, connectString)
                    If zeitzuschlag.Zeit = 0 And zeitzuschlag.Geld = 0 Then
                        strStundenZuschlag = "0"
                        _zeitFaktor = 0
                        _geldFaktor = 0
                    Else
                        strStundenZuschlag = "1"
                        _zeitFaktor = zeitzuschlag.Zeit
                        _geldFaktor = zeitzuschlag.Geld
                    End If
                End If
            End If

            ' The ID and RESSOURCE pair identifies the row for UpdateRow.
            Dim keys(1), vals(1) As String

            keys(0) = "ID"
            keys(1) = "RESSOURCE"

            vals(0) = _id
            vals(1) = _ressource

            ' Thirty-two parallel entries: values(i) is written to columns(i). Adding a column
            ' means growing both arrays and keeping the indexes aligned. MDATUM and BENUTZER are
            ' not in the list; the user is passed to UpdateRow separately.
            Dim columns(31), values(31) As String

            columns(0) = "BEREICH"
            columns(1) = "KONTO"
            columns(2) = "AUFTRAG"
            columns(3) = "KOST"
            columns(4) = "KTR"
            columns(5) = "GENR"
            columns(6) = "DATUM"
            columns(7) = "MENGE"
            columns(8) = "ME"
            columns(9) = "MENGE1"
            columns(10) = "ME1"
            columns(11) = "ANSATZ"
            columns(12) = "BUCHTXT"
            columns(13) = "NOTIZ"
            columns(14) = "VERRECH"
            columns(15) = "VERBUCHT"
            columns(16) = "AUFTRAGBEZ"
            columns(17) = "OLENTRYID"
            columns(18) = "QMSMELDUNGID"
            columns(19) = "VON"
            columns(20) = "BIS"
            columns(21) = "GEZNR"
            columns(22) = "GEBEREICH"
            columns(23) = "GEACCOUNT"
            columns(24) = "PROJEKT"
            columns(25) = "MEHRZEIT"
            columns(26) = "ZFAKTOR"
            columns(27) = "GFAKTOR"
            columns(28) = "DATSORT"
            columns(29) = "JAHR"
            columns(30) = "MONAT"
            columns(31) = "TAG"

            values(0) = _bereich
            values(1) = _konto
            values(2) = _auftrag
            values(3) = _kostenstelle
            values(4) = _kostenträger
            values(5) = _geschäftsID
            values(6) = _buchdatum
            values(7) = _menge.ToString
            values(8) = _me
            values(9) = _menge1.ToString
            values(10) = _me1
            values(11) = _ansatz.ToString
            values(12) = _buchtext
            values(13) = _notiz
            values(14) = _verrechnung.ToUpper
            values(15) = _verbucht.ToUpper
            values(16) = _auftragbez
            values(17) = _olEntryID
            values(18) = _qmsMeldungID
            values(19) = _ZeitVon
            values(20) = _ZeitBis
            values(21) = _geschäftsZNR
            values(22) = _geschäftsBEREICH
            values(23) = _geschäftsACCOUNT
            values(24) = _projekt
            values(25) = strStundenZuschlag
            values(26) = _zeitFaktor.ToString
            values(27) = _geldFaktor.ToString
            ' Derived columns: a booking on 5 March gives DATSORT as year.03.05, MONAT "03" and
            ' TAG "05". The zero padding keeps text comparisons and sorting in date order.
            values(28) = datum.ToString("yyyy.MM.dd")
            values(29) = datum.Year.ToString
            values(30) = datum.Month.ToString.PadLeft(2, "0"c)
            values(31) = datum.Day.ToString.PadLeft(2, "0"c)

            Dim result As gecko.runtime.DataLayer.DbOperationResult
            result = DataLayer.UpdateRow(cTableName, keys, vals, columns, values, benutzerID, connectString, pt, False, False)

            Return result.ErrorMessage
        End Function

        ''' <summary>
        ''' Rewrites only MENGE, VON, BIS, ZFAKTOR, GFAKTOR and MEHRZEIT for an existing row. It
        ''' does not recompute factors or check the date, so the caller sets the factors beforehand.
        ''' </summary>
        Public Function SaveZuschlag(ByVal benutzerID As String, ByVal connectString As String) As String
            If _id.Length = 0 Then
                Return "ID nicht definiert"
            End If
            If _ressource.Length = 0 Then
                Return "RESSOURCE nicht definiert"
            End If

            If _ZeitVon.Length = 0 Then
                _ZeitVon = "00:00"
            Else
                _ZeitVon = Format.Zeit(_ZeitVon)
            End If
            If _ZeitBis.Length = 0 Then
                _ZeitBis = "00:00"
            Else
                _ZeitBis = Format.Zeit(_ZeitBis)
            End If

            ' The same rule as in Save: MEHRZEIT is "0" only when both factors are zero.
            Dim strStundenZuschlag As String = "1"
            If (_zeitFaktor = 0 And _geldFaktor = 0) Then
                strStundenZuschlag = "0"
            Else
                ' there is a StundenZuschlag
            End If

            Dim keys(1), vals(1) As String

            keys(0) = "ID"
            keys(1) = "RESSOURCE"

            vals(0) = _id
            vals(1) = _ressource

            Dim columns(5), values(5) As String

            columns(0) = "MENGE"
            columns(1) = "VON"
            columns(2) = "BIS"
            columns(3) = "ZFAKTOR"
            columns(4) = "GFAKTOR"
            columns(5) = "MEHRZEIT"

            values(0) = _menge.ToString
            values(1) = _ZeitVon
            values(2) = _ZeitBis
            values(3) = _zeitFaktor.ToString
            values(4) = _geldFaktor.ToString
            values(5) = strStundenZuschlag

            Dim result As gecko.runtime.DataLayer.DbOperationResult
            result = DataLayer.UpdateRow(cTableName, keys, vals, columns, values, benutzerID, connectString, pt, False, False)

            Return result.ErrorMessage
        End Function

    End Class

    ''' <summary>
    ''' Loads bookings into an ItemsCollection.
    ''' </summary>
    Public Class Items

        Private _items As New ItemsCollection
        Public Sub New()
        End Sub

        Public Property List() As ItemsCollection
            Get
                Return _items
            End Get
            Set(ByVal Value As ItemsCollection)
                _items = Value
            End Set
        End Property

        ''' <summary>
        ''' filterExpression is raw SQL added with AND after the LC filter. Items are appended to
        ''' the existing List, so a second call adds to the earlier results rather than replacing
        ''' them.
        ''' </summary>
        Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)
            Dim strSort As String = sortExpression
            ' Without a sort expression, bookings come newest first by DATSORT.
            If (sortExpression.Length = 0) Then
                strSort = "DATSORT DESC"
            End If

            Dim strTxtSQL As String
            strTxtSQL = "SELECT * FROM Stunden"
            strTxtSQL &= " WHERE LC<>'J'"
            If (filterExpression.Length <> 0) Then
                strTxtSQL &= " AND " & filterExpression
            End If
            strTxtSQL &= " ORDER BY " & strSort

            Dim aTable As DataTable
            aTable = DataLayer.GetData(strTxtSQL, Nothing, connectString, pt, "", Nothing)

            If (aTable Is Nothing) Then
                Return
            End If

            For Each aRow As DataRow In aTable.Rows
                Dim newItem As New Stunden.Item(aRow)
                List.Add(newItem)
            Next
        End Sub

    End Class

    ''' <summary>
    ''' Typed list of Stunden.Item built on CollectionBase.
    ''' </summary>
    Public Class ItemsCollection : Inherits System.Collections.CollectionBase

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The getter casts the stored object back to Stunden.Item.
        ''' </summary>
        Default Public Property Item(ByVal index As Integer) As Stunden.Item
            Get
                Return CType(List(index), Stunden.Item)
            End Get
            Set(ByVal value As Stunden.Item)
                List(index) = value
            End Set
        End Property

        ''' <summary>
        ''' Friend, so only code in this assembly, such as Items.Read, can add items. It returns the
        ''' index of the new entry.
        ''' </summary>
        Friend Function Add(ByVal value As Stunden.Item) As Integer
            Return (List.Add(value))
        End Function

    End Class
#End Region

End Class
End Namespace
