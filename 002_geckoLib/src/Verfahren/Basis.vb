Imports gecko.lib.Karteien
Imports gecko.runtime

Namespace Verfahren
''' <summary>
''' Shared helpers around the Verfahren table. Each row there is one step of a case, keyed by MODUL,
''' BEREICH, FALLID, ZNR and step ID, and carries a date, DATSORT, status and duration. The methods
''' read step lists, shift dates and collect pending steps for overview tables.
''' </summary>
Public Class Basis
    ''' <summary>
    ''' Status codes stored in Verfahren.STATUS as one-character strings.
    ''' RecalculateTermineDescendant writes Fixiert. GetPendenteSchritte3 selects only the Pendent
    ''' value "0", which it writes as a literal.
    ''' </summary>
    Public Structure DefStatus
        Public dummy As String
        ''' <summary>ID for Status PENDENT</summary>
        Public Const Pendent As String = "0"
        ''' <summary>ID for Status IRRELEVANT</summary>
        Public Const Irrelevant As String = "1"
        ''' <summary>ID for Status ERLEDIGT</summary>
        Public Const Erledigt As String = "2"
        ''' <summary>ID for Status FIXIERT</summary>
        Public Const Fixiert As String = "3"
    End Structure


    ''' <summary> Constants used on VERFAHREN </summary>
    Public Structure DefTbl
        ''' <summary>N A M E</summary>
        Private Dummy As String
        ''' <summary>
        ''' Column names of the Verfahren table. HasVerfahren builds its key array from MODUL,
        ''' BEREICH, FALLID and ZNR here, while the SQL strings elsewhere in this class spell the
        ''' names out directly.
        ''' </summary>
        Public Const MODUL As String = "MODUL"
        Public Const FALLID As String = "FALLID"
        Public Const ZNR As String = "ZNR"
        Public Const BEREICH As String = "BEREICH"
        Public Const ID As String = "ID"
        Public Const VIEWORDER As String = "VIEWORDER"
        Public Const DATUM As String = "DATUM"
        Public Const DATSORT As String = "DATSORT"
        Public Const STATUS As String = "STATUS"
        Public Const DAUER As String = "DAUER"
        Public Const AREAID As String = "AREAID"
        Public Const BENUTZER As String = "BENUTZER"
        Public Const MDATUM As String = "MDATUM"
    End Structure
    ''' <summary>
    ''' Column names of the result returned by GetNextMilestones. GetPendenteSchritte3 reads DATUM
    ''' through this structure when it fills the MILESTONES column.
    ''' </summary>
    Public Structure DefTblMilestones
        Public dummy As String
        ''' <summary>N A M E</summary>
        Public Const MODUL As String = "MODUL"
        Public Const BEREICH As String = "BEREICH"
        Public Const FALLID As String = "FALLID"
        Public Const ZNR As String = "ZNR"
        Public Const ID As String = "ID"
        Public Const BEZ As String = "BEZ"
        Public Const FOLGE As String = "FOLGE"
        Public Const DATUM As String = "DATUM"
    End Structure

    ''' <summary>
    ''' Used only by HasVerfahren; the other queries write the table name into their SQL text.
    ''' </summary>
    Friend Const cTableName As String = "Verfahren"

    ''' <summary>
    ''' Provider type passed to every DataLayer call in this class. Because it is a shared writable
    ''' field, a change applies to all later calls in the process.
    ''' </summary>
    Friend Shared pt As gecko.runtime.DataLayer.ProviderType = gecko.runtime.DataLayer.ProviderType.SqlServer

    ''' <summary>alle Actions (deep read)</summary>
    Public Shared Function GetItems(
        ByVal modulID As String,
        ByVal bereichID As String,
        ByVal fallID As String,
        ByVal fallZNR As String,
        ByVal currentKpunktID As String,
        ByVal params As gecko.lib.Karteien.Mandant.CurrentParameter,
        ByVal connectString As String) As ArrayList

        ' Each entry is a myItems pair of step ID and display name, added in the order the source
        ' list delivers the steps.
        Dim al As New ArrayList
        ' Stays empty when no current step is given. An empty folgeNr means every step is listed;
        ' a non-empty one means only the steps after it are listed.
        Dim folgeNr As String = ""
        ' Length is used as a Boolean here, so any non-zero length counts as true.
        If currentKpunktID.Length Then
            folgeNr = gecko.lib.Karteien.Verfahrensschritt.FolgeNr(modulID, bereichID, currentKpunktID, connectString)
        End If

        'visited Verfahreskarte (= current pendenter Verfahrensschritt)
        Dim adrItems As New Items(modulID, bereichID, fallID, fallZNR)
        ' Loads the steps already recorded for this case. The empty sort argument leaves the
        ' ordering to Items.Read.
        adrItems.Read("", connectString, False)

        'VERFAHRESKARTE noch nicht erstellt
        If adrItems.List.Count = 0 Then
            ' No steps are recorded for this case yet, so the step template for the module and
            ' area is used instead.
            Dim dt As DataTable = gecko.lib.Karteien.Verfahrensschritt.ToTable(modulID, bereichID, connectString, "", "")
            If dt IsNot Nothing Then
                Dim pos As Integer = 1
                For Each dr As DataRow In dt.Rows
                    ' Invalid template rows are skipped and do not advance pos, so the numbering
                    ' has no gaps across the valid rows.
                    If Validation.RecIsGültig(dr, True, "") Then
                        Dim id As String = gecko.runtime.Format.ToString(dr("ID"))
                        Dim name As String = gecko.runtime.Format.ToString(dr("BEZ"))
                        If folgeNr.Length = 0 Then
                            ' Example: the third valid row named X becomes "03  X". PadLeft only
                            ' pads, so position 100 stays "100".
                            name = pos.ToString.PadLeft(2, "0"c) & "  " & name
                            If modulID = "BAKO" Then
                                ' Only BAKO steps get the BEWILLIGUNG, BAUBEGINN or BAUENDE
                                ' marker, matched on the template's FOLGE value.
                                name = FormatVerfahrensschrittName(name, gecko.runtime.Format.ToString(dr("FOLGE")), params)
                            End If
                            al.Add(New gecko.runtime.myItems(id, name))
                        Else
                            Dim nr As String = gecko.runtime.Format.ToString(dr("FOLGE"))
                            ' FOLGE values are compared as strings, not as numbers, so equal-width
                            ' values such as "05" and "12" order as expected.
                            If nr > folgeNr Then
                                If modulID = "BAKO" Then
                                    name = FormatVerfahrensschrittName(name, nr, params)
                                End If
                                al.Add(New gecko.runtime.myItems(id, name))
                            End If
                        End If
                        pos += 1
                    End If
                Next
            End If
        Else
            ' Same two modes as the template branch, but over the recorded steps. Here pos counts
            ' every item, because there is no validity check.
            Dim pos As Integer = 1
            For Each li As Item In adrItems.List
                If folgeNr.Length = 0 Then
                    ' The position prefix appears only in the full list, never in the list of
                    ' steps after the current one.
                    Dim name As String = pos.ToString.PadLeft(2, "0"c) & "  " & li.KpunktName
                    If modulID = "BAKO" Then
                        name = FormatVerfahrensschrittName(name, li.KpunktFolgeNr, params)
                    End If
                    al.Add(New gecko.runtime.myItems(li.KpunktID, name))
                Else
                    ' Only steps whose FOLGE sorts after the current step's FOLGE are offered, and
                    ' they carry no position prefix.
                    If li.KpunktFolgeNr > folgeNr Then
                        Dim name As String = li.KpunktName
                        If modulID = "BAKO" Then
                            name = FormatVerfahrensschrittName(name, li.KpunktFolgeNr, params)
                        End If
                        al.Add(New gecko.runtime.myItems(li.KpunktID, name))
                    End If
                End If

                pos += 1
            Next
        End If

        Return al
    End Function

    ''' <summary>
    ''' Returns a two-element array {KPunkt ID, area SOLLTAGE} for the step whose AUFGABE is
    ''' LEGISLATIVE in this module and area. Both elements stay empty when no such row exists.
    ''' </summary>
    Public Shared Function MaximumFrist(ByVal pModulID As String, ByVal pBereichID As String, ByVal connectString As String) As String()
        Dim res() As String = {"", ""}
        Dim sql As String = "SELECT KPunkt.ID"
        sql &= ", Bereich.SOLLTAGE"
        sql &= " FROM KPunkt"
        sql &= " INNER JOIN Bereich ON (KPunkt.BEREICH=Bereich.ID AND KPunkt.MODUL=Bereich.MODUL)"
        sql &= " WHERE KPunkt.MODUL='" & pModulID & "'"
        sql &= " AND KPunkt.AUFGABE='LEGISLATIVE'"
        sql &= " AND KPunkt.BEREICH='" & pBereichID & "'"
        ' Only one row is read. If several steps match, DataLayer.GetDataRow and the database
        ' decide which one comes back.
        Dim dr As DataRow = DataLayer.GetDataRow(sql, Nothing, connectString, pt, True, "", Nothing)
        If dr IsNot Nothing Then
            res(0) = gecko.runtime.Format.ToString(dr("ID"))
            ' SOLLTAGE passes through Validation.ToLong before it is turned back into text.
            res(1) = Validation.ToLong(dr("SOLLTAGE")).ToString
        End If
        Return res
    End Function

    ''' <summary>
    ''' The result comes straight from DataLayer.RowIsAdded on the Verfahren table, matched on the
    ''' four key columns with the given values in the same order.
    ''' </summary>
    Public Shared Function HasVerfahren(ByVal modulID As String, ByVal bereichID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal connectString As String) As Boolean
        Dim arKey() As String = {DefTbl.MODUL, DefTbl.BEREICH, DefTbl.FALLID, DefTbl.ZNR}
        Dim arVal() As String = {modulID, bereichID, fallID, fallZNR}
        Dim res As Boolean = DataLayer.RowIsAdded(cTableName, arKey, arVal, connectString, pt, False)
        Return res
    End Function

    ''' <summary>AUSFÜHREN des VERFAHRESSCHRITTES:
    ''' Update von Verfahren. Datum/Datum= pDatum</summary>
    Public Shared Function UpdateDatum(
        ByVal pModulID As String,
        ByVal pBereichID As String,
        ByVal pFallID As String,
        ByVal pFallZNR As String,
        ByVal pKpunktID As String,
        ByVal pDatum As String,
        ByVal connectString As String) As String

        ' Returns a German error text instead of throwing. An empty result means the update ran
        ' without a reported error.
        If pKpunktID.Length = 0 Then Return "ID KPUNKT nicht bekannt"

        ' This check also ensures that Convert.ToDateTime below can parse pDatum.
        If Not Validation.IsDate(pDatum) Then Return "Wert DATUM nicht korrekt"

        Dim sql As String = "UPDATE Verfahren"
        sql &= " SET DATUM='" & pDatum & "'"
        ' DATSORT holds the same date as yyyy.MM.dd text, so string comparison and ORDER BY sort
        ' chronologically. GetPendenteSchritte3 relies on this when it compares against its
        ' cutoff.
        sql &= ", DATSORT='" & Convert.ToDateTime(pDatum).ToString("yyyy.MM.dd") & "'"
        sql &= " WHERE ID='" & pKpunktID & "'"

        sql &= " AND MODUL='" & pModulID & "'"

        sql &= " AND FALLID='" & pFallID & "'"
        sql &= " AND ZNR='" & pFallZNR & "'"
        ' With an empty area, the step is updated in every area of the case.
        If pBereichID.Length Then
            sql &= " And BEREICH='" & pBereichID & "'"
        End If

        ' The step is matched on its ID together with module, case and ZNR, so the same step ID in
        ' other cases is not touched.
        Dim res As gecko.runtime.DataLayer.DbOperationResult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql, connectString, pt)    'AUSFÜHREN Verfahrensschritt

        ' Empty when the command ran without error; otherwise the DataLayer's message is passed
        ' through.
        Return res.ErrorMessage
    End Function

    ''' <summary>NÄCHSTE SCHRITTE (Verfahrensschritte grösster folgenr oberhalb currentKpunktID) UNUSED</summary>
    Public Shared Function GetNextSteps_UNUSED(ByVal modulID As String, ByVal bereichID As String, ByVal currentKpunktID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal connectString As String) As ArrayList
        Dim al As New ArrayList


        Dim currentFolgeNr As String = gecko.lib.Karteien.Verfahrensschritt.FolgeNr(modulID, bereichID, currentKpunktID, connectString)

        If currentFolgeNr.Length Then

            'visited Verfahreskarte
            Dim adrItems As New Items(modulID, bereichID, fallID, fallZNR)
            adrItems.Read("", connectString, False)

            'VERFAHRESKARTE noch nicht erstellt
            If adrItems.List.Count = 0 Then
                Dim dt As DataTable = gecko.lib.Karteien.Verfahrensschritt.ToTable(modulID, bereichID, connectString, "", "")
                If dt IsNot Nothing Then
                    For Each dr As DataRow In dt.Rows
                        Dim folgeNr As String = gecko.runtime.Format.ToString(dr.Item("FOLGE"))
                        If folgeNr > currentFolgeNr Then
                            If Validation.RecIsGültig(dr, True, "") Then
                                al.Add(New gecko.runtime.myItems(gecko.runtime.Format.ToString(dr.Item("ID")), gecko.runtime.Format.ToString(dr.Item("BEZ"))))
                            End If
                        End If
                    Next
                End If
            Else
                For Each li As Item In adrItems.List
                    If li.KpunktFolgeNr > currentFolgeNr Then
                        al.Add(New gecko.runtime.myItems(li.KpunktID, li.KpunktName))
                    End If
                Next
            End If
        End If

        Return al
    End Function

    ''' <summary>NÄCHSTER SCHRITT (Verfahrensschritt grösster folgenr oberhalb currentKpunktID)</summary>
    Public Shared Function GetNextStep(ByVal modulID As String, ByVal bereichID As String, ByVal currentKpunktID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal connectString As String) As String
        ' An empty result means one of three things: no FOLGE was found for the current step, the
        ' case has no recorded steps, or no recorded step comes after the current one.
        Dim res As String = ""


        ' FOLGE of the current step in the template. If none can be determined, the method returns
        ' an empty string without reading the case.
        Dim currentFolgeNr As String = gecko.lib.Karteien.Verfahrensschritt.FolgeNr(modulID, bereichID, currentKpunktID, connectString)

        If currentFolgeNr.Length Then

            'visited Verfahreskarte
            Dim adrItems As New Items(modulID, bereichID, fallID, fallZNR)
            adrItems.Read("", connectString, False)

            ' Unlike GetItems, this method has no fallback to the template when the case has no
            ' recorded steps.
            If adrItems.List.Count Then
                ' Returns the ID of the first recorded step whose FOLGE sorts after the current
                ' one. Which step comes first depends on the order Items.Read returns with an
                ' empty sort argument.
                For Each li As Item In adrItems.List
                    If li.KpunktFolgeNr > currentFolgeNr Then
                        If li.KpunktProzessNr.Length Then
                            res = li.KpunktID
                            Exit For
                        Else
                            res = li.KpunktID
                            Exit For
                        End If
                    End If
                Next
            End If
        End If

        Return res
    End Function

    ''' <summary>RECALCULATE START VIEW KPUNKT + DESCENDANTS</summary>
    ''' <param name="pStartKpunktID">ViewOrder des StartKpunkts</param>
    ''' <remarks> für pDatumPer (I mportant: DatumSitzungstermin in GesuchKontrolle, für Verfahrensschritte bezieht man sich auf die Mitversender des beteiligten Gremiums o'ToDay + 3 Wochen (Beschlusstermin für beteiligte Ämter))</remarks>
    Public Shared Sub RecalculateTermineDescendant(
           ByVal pModulID As String,
           ByVal pBereichID As String,
           ByVal pFallID As String,
           ByVal pFallZNR As String,
           ByVal pStartKpunktID As String,
           ByVal pDatumPer As String,
           ByVal connectString As String)


        ' -1 marks that the start step was not found; in that case the method ends without
        ' changing anything.
        Dim viewStartPos As Integer = -1
        Dim sql As String = "SELECT VIEWORDER"
        sql &= " FROM Verfahren"
        sql &= " WHERE MODUL='" & pModulID & "'"
        sql &= " AND BEREICH='" & pBereichID & "'"
        sql &= " AND FALLID='" & pFallID & "'"
        ' The ZNR filter is optional. With an empty ZNR, every ZNR of the case matches, and the
        ' single value returned is used.
        If pFallZNR.Length Then
            sql &= " AND ZNR='" & pFallZNR & "'"
        End If
        sql &= " AND ID='" & pStartKpunktID & "'"

        Dim viewPos As String = DataLayer.GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)
        ' VIEWORDER must be a whole number; otherwise viewStartPos stays -1.
        If Validation.IsGanzzahl(viewPos) Then viewStartPos = Convert.ToInt32(viewPos)
        If viewStartPos = -1 Then Exit Sub


        Dim itemStart As Integer = viewStartPos

        'visited -> items (descending)
        Dim InfoItems As New Items(pModulID, pBereichID, pFallID, pFallZNR)
        ' Sorting by descending VIEWORDER makes the loop pass the later steps first, then the
        ' start step, then the earlier steps. Each earlier step's date is derived from the step
        ' visited just before it.
        Dim orderby As String = "Verfahren.VIEWORDER DESC"
        InfoItems.Read(orderby, connectString, False)

        If InfoItems.List.Count Then
            ' IDs of steps tied to the session calendar. For these steps the computed date is
            ' replaced by a session date.
            Dim ConnectKalenderFahrplan As List(Of String) = gecko.lib.Karteien.Verfahrensschritt.GetKalenderConnectedItems(pModulID, pBereichID, connectString)
            Dim PrevDatumPer As String = ""
            'SITZUNGSDATEN für aktuelles Jahr. Man geht aber von Minimum 99 Sitzungen der MILESTONES VER/GRES/KR aus
            Dim PeriodeJahr As Integer = Date.Today.Year

            ' The year follows pDatumPer when it is a valid date; otherwise the current year is
            ' used.
            If Validation.IsDate(pDatumPer) Then
                PeriodeJahr = CType(pDatumPer, Date).Year
            End If

            Dim dDaysOff As ArrayList = gecko.lib.Karteien.Kalender.FerienUndFeiertage(PeriodeJahr, connectString, 99)
            ' All session dates, unfiltered. GetNextSitzungsdatum narrows this view by calendar ID
            ' through RowFilter on each call.
            Dim dvSitzungen As DataView = gecko.lib.Karteien.Kalender.GetSitzungen(connectString, "")

            For Each li As Item In InfoItems.List
                ' Steps after the start step (higher VIEWORDER) are not changed, but their date is
                ' still passed on to PrevDatumPer at the bottom of the loop.
                If li.ViewOrder <= itemStart Then


                    Dim vDatumPer As Date
                    Dim sDatumPer As String

                    'REPLACE UP
                    If li.ViewOrder = itemStart Then
                        ' The start step takes pDatumPer unchanged and is marked Fixiert.
                        ' pDatumPer must parse as a date here, or Convert.ToDateTime throws.
                        sql = "UPDATE Verfahren"
                        sql &= " SET DATUM='" & pDatumPer & "'"
                        sql &= ", DATSORT='" & Convert.ToDateTime(pDatumPer).ToString("yyyy.MM.dd") & "'"
                        sql &= ", STATUS='" & gecko.lib.Verfahren.Basis.DefStatus.Fixiert & "'"
                        sql &= " WHERE MODUL='" & pModulID & "'"
                        sql &= " AND BEREICH='" & pBereichID & "'"
                        sql &= " AND FALLID='" & pFallID & "'"
                        If pFallZNR.Length Then
                            sql &= " AND ZNR='" & pFallZNR & "'"
                        End If
                        sql &= " AND ID='" & li.KpunktID & "'"

                        Dim err As gecko.runtime.DataLayer.DbOperationResult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql, connectString, pt)
                        ' Any database error ends the whole run. Rows already updated keep their
                        ' new values, and the remaining steps keep their old dates.
                        If err.ErrorMessage.Length Then Exit Sub
                        ' The in-memory item is updated too, so the next step derives its date
                        ' from the new value through PrevDatumPer.
                        li.DatumPer = pDatumPer

                        'REPLACE DESCENDANT
                    Else
                        Dim pend_DAUER As Integer
                        ' A step is recalculated only if both the previous step's date and its own
                        ' current date are valid. Otherwise it keeps its value, and that value is
                        ' still passed on.
                        If Validation.IsDate(PrevDatumPer) And Validation.IsDate(li.DatumPer) Then

                            ' Steps with FOLGE "00" keep their date but still pass it on to the
                            ' next step.
                            If li.KpunktFolgeNr <> "00" Then
                                ' Counts back from the previous step: a Dauer of 10 gives a date
                                ' 10 days before the previous step's date.
                                vDatumPer = CType(PrevDatumPer, Date).AddDays(li.KpunktDauer * -1)

                                If ConnectKalenderFahrplan.Contains(li.KpunktID) Then
                                    'FAHRPLANDATUM ***
                                    Dim KalenderID As String = li.KpunktKalenderID
                                    ' Looks up the latest session of the step's calendar on or
                                    ' before the previous step's date; if one is found, it
                                    ' replaces the Dauer-based date. Example: the previous step
                                    ' falls on day 20 and Dauer is 10, giving day 10, but a
                                    ' session on day 14 wins and DAUER becomes 6.
                                    Dim FahrplanDatum As String = GetNextSitzungsdatum(KalenderID, CType(PrevDatumPer, Date), dvSitzungen, True)  'aktuellstes Datum, das <= isDate
                                    If FahrplanDatum.Length Then
                                        vDatumPer = CType(FahrplanDatum, Date)
                                    End If
                                End If
                                ' Stored as dd.MM.yyyy, which is the form the next iteration
                                ' parses through PrevDatumPer.
                                sDatumPer = vDatumPer.ToString("dd.MM.yyyy")
                                ' DAUER is rewritten as the actual gap in days between the
                                ' previous step and the new date, so it can differ from the old
                                ' Dauer after a calendar snap.
                                pend_DAUER = CType(PrevDatumPer, Date).Subtract(vDatumPer).Days

                                sql = "UPDATE Verfahren"
                                sql &= " SET DATUM='" & sDatumPer & "'"
                                sql &= ", DATSORT='" & vDatumPer.ToString("yyyy.MM.dd") & "'"
                                sql &= ", DAUER=" & pend_DAUER.ToString
                                sql &= ", STATUS='" & gecko.lib.Verfahren.Basis.DefStatus.Fixiert & "'"
                                sql &= " WHERE MODUL='" & pModulID & "'"
                                sql &= " AND BEREICH='" & pBereichID & "'"
                                sql &= " AND FALLID='" & pFallID & "'"
                                If pFallZNR.Length Then
                                    sql &= " AND ZNR='" & pFallZNR & "'"
                                End If
                                sql &= " AND ID='" & li.KpunktID & "'"

                                Dim err As gecko.runtime.DataLayer.DbOperationResult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql, connectString, pt)
                                If err.ErrorMessage.Length Then Exit Sub
                                li.DatumPer = sDatumPer
                            End If

                        End If   '..prevDatum

                    End If  'replace select Kpunkt/descendants
                End If
                ' Runs for every item, including skipped and unchanged ones, so each step is
                ' always measured against its direct predecessor in the descending list.
                PrevDatumPer = li.DatumPer
            Next

        End If
    End Sub

    ''' <summary>SITZUNGSDATUM - z.B. normiert für Beschlusstermine für beteiligte Ämter, die beschliessen (Beschlusspendenz durch Behandlung Gremium) = ToDay + 3 Wochen</summary>
    ''' <param name="pDatumPer">Requested Datum</param>
    ''' <param name="pDauer">aktueller Wert der Verfahrensschritt.Dauer</param>
    ''' <returns>Calc Datum</returns>
    Public Shared Function GetNextDatum(
           ByVal pDatumPer As String,
           ByVal alDaysOff As ArrayList,
           Optional ByVal pDauer As Integer = -1
           ) As Date

        ' pDatumPer must convert to Date, or CType throws.
        Dim nextdatum As Date = CType(pDatumPer, Date)
        ' -1 means no duration and leaves the date unchanged. Any other value, including 0 or a
        ' negative number, is added as days.
        If pDauer <> -1 Then
            nextdatum = CType(pDatumPer, Date).AddDays(pDauer)
        End If

        ' A weekend date moves back to the Friday before: Saturday by one day, Sunday by two. The
        ' resulting Friday is not checked against alDaysOff.
        If nextdatum.DayOfWeek = DayOfWeek.Saturday Then
            nextdatum = nextdatum.AddDays(-1)

        ElseIf nextdatum.DayOfWeek = DayOfWeek.Sunday Then
            nextdatum = nextdatum.AddDays(-2)

        Else
            'check daysOff
            Dim isSpecial As Boolean = False
            ' alDaysOff must hold dates as dd.MM.yyyy strings, because IndexOf compares the
            ' formatted text.
            If alDaysOff IsNot Nothing Then
                Dim pos As Integer = alDaysOff.IndexOf(nextdatum.ToString("dd.MM.yyyy"))
                If pos <> -1 Then
                    isSpecial = True
                End If
            End If
            If isSpecial Then
                ' From a day off, the date steps back one day at a time until it reaches a weekday
                ' not in the list. For example, a Monday holiday lands on the Friday before, or
                ' earlier if that Friday is also off.
                nextdatum = nextdatum.AddDays(-1)
                Do While nextdatum.DayOfWeek = DayOfWeek.Saturday OrElse nextdatum.DayOfWeek = DayOfWeek.Sunday OrElse alDaysOff.IndexOf(nextdatum.ToString("dd.MM.yyyy")) <> -1
                    nextdatum = nextdatum.AddDays(-1)
                Loop
            End If
        End If

        Return nextdatum
    End Function

    ''' <summary>
    ''' Returns a session date of the given calendar as dd.MM.yyyy text. Returns an empty string
    ''' when the calendar ID is empty, the view is Nothing, or no date qualifies.
    ''' </summary>
    Public Shared Function GetNextSitzungsdatum(
        ByVal pKalenderID As String,
        ByVal pDatum As Date,
        ByVal dv As DataView,
        Optional ByVal pGetAbsteigend As Boolean = False
        ) As String
        Dim res As String = ""
        If pKalenderID.Length = 0 OrElse dv Is Nothing Then Return res

        ' RowFilter is set on the caller's view and stays in place after return; each call
        ' overwrites the previous filter.
        dv.RowFilter = "ID='" & pKalenderID & "'"

        If pGetAbsteigend Then
            'SITZUNGSDATEN in DataView absteigend, grösstes pDatum <= pToDate suchen
            dv.Sort = "DATUM DESC"
            ' In descending order, the first row on or before pDatum is the latest session not
            ' after pDatum.
            For i As Integer = 0 To dv.Count - 1
                Dim dat As Date = CDate(dv.Item(i)("DATUM"))
                If dat <= pDatum Then
                    res = dat.ToString("dd.MM.yyyy")
                    Exit For
                End If
            Next
        Else
            'SITZUNGSDATEN in DataView aufsteigend, kleinstes pDatum >= pFromDatum suchen
            For i As Integer = 0 To dv.Count - 1
                Dim dat As Date = CDate(dv.Item(i)("DATUM"))
                If dat >= pDatum Then
                    res = dat.ToString("dd.MM.yyyy")
                    Exit For
                End If
            Next
        End If
        Return res
    End Function

    ''' <summary>MODULE as Array String</summary>
    Public Shared Function ModuleToString() As String()
        ' The array literal creates a new array on each call.
        Dim res() As String = {"PEKO", "BAKO"}
        Return res
    End Function

    ''' <summary>Selector-List für MODULE</summary>
    Public Shared Function ModuleToList(Optional listOfLizenzierteModuleAktiv As List(Of String) = Nothing) As List(Of KeyValuePair(Of String, String))
        ' With a licence list, only the licensed modules among PEKO and BAKO appear, in that order
        ' and without a blank entry. Without a list, an entry with an empty key, "Nicht
        ' selektioniert", comes first, followed by both modules.
        Dim res As New List(Of KeyValuePair(Of String, String))
        If listOfLizenzierteModuleAktiv IsNot Nothing Then
            Dim arModule() As String = {"PEKO", "BAKO"}
            For i As Integer = 0 To arModule.Length - 1
                If listOfLizenzierteModuleAktiv.Contains(arModule(i)) Then
                    If arModule(i) = "PEKO" Then
                        res.Add(New KeyValuePair(Of String, String)("PEKO", "Fallführung"))
                    ElseIf arModule(i) = "BAKO" Then
                        res.Add(New KeyValuePair(Of String, String)("BAKO", "Bauadministration"))
                    End If
                End If
            Next
        Else
            res.Add(New KeyValuePair(Of String, String)("", "Nicht selektioniert"))
            res.Add(New KeyValuePair(Of String, String)("PEKO", "Fallführung"))
            res.Add(New KeyValuePair(Of String, String)("BAKO", "Bauadministration"))
        End If
        Return res
    End Function

    ''' <summary>List of Pendente Schritte (Filter pFristenBis) für einzelnes Modul</summary>
    ''' <remarks>Einsatz für Agenda Tabellarische Übersicht Pendente Pendenzen (für alle Benutzer)</remarks>
    Public Shared Function GetPendenteSchritte1(ByVal modulId As String,
                                               ByVal connectString As String,
                                               Optional ByVal pFristenBis As String = "",
                                               Optional ByVal pFallBereichID As String = "") _
    As DataTable

        ' Wraps one module into the filter with dashboard mode off, so milestones are looked up
        ' and no Verantwortlich restriction applies.
        Dim f As New GetPendenteSchritteFilter
        f.arModule = {modulId}
        f.FristenBis = pFristenBis
        f.FallBereichID = pFallBereichID
        Dim res As DataTable = GetPendenteSchritte3(f, connectString)
        Return res

    End Function

    ''' <summary>List of Pendente Schritte (Filter pFristenBis) für alle freigeschaltete Module</summary>
    ''' <remarks>Einsatz in Module-Dashboard-Zeilen Projekte - Bauverfahren - Sitzungsbeschlüsse, Meine Geschäfte - Fallführung</remarks>
    Public Shared Function GetPendenteSchritteForCurrentUser(ByVal modulId As String, ByVal userLogin As String, ByVal connectString As String) As DataTable

        ' Dashboard mode skips milestones. With a non-empty login, it returns only cases whose
        ' REGORT maps to that login in MyInternCode.
        Dim f As New GetPendenteSchritteFilter
        f.arModule = {modulId}
        f.GetForDashboard = True
        f.UserLogin = userLogin
        Dim res As DataTable = GetPendenteSchritte3(f, connectString)
        Return res

    End Function


    ''' <summary>
    ''' Filter for GetPendenteSchritte3. An empty string means no restriction for FallBereichID,
    ''' Verantwortlich and AufgabeText; an empty FristenBis means today plus three days.
    ''' </summary>
    Public Class GetPendenteSchritteFilter
        ''' <summary>
        ''' The default is one empty module ID, which yields a query for MODUL=''.
        ''' </summary>
        Public arModule() As String = {""}
        Public FristenBis As String = ""
        Public FallBereichID As String = ""
        ''' <summary>
        ''' Ignored in dashboard mode when UserLogin is set, because the login filter takes its
        ''' place.
        ''' </summary>
        Public Verantwortlich As String = ""
        Public AufgabeText As String = ""
        Public UserLogin As String = ""
        ''' <summary>Eingesetzt für Agenda Tabellarische Übersicht</summary>
        Public GetForDashboard As Boolean = False
    End Class

    ''' <summary>List of Pendente Schritte</summary>
    Public Shared Function GetPendenteSchritte3(ByVal f As GetPendenteSchritteFilter, ByVal connectString As String) As DataTable

        ' Output schema comes from CreateTableOutput. The table holds at most one row per case
        ' within each module of f.arModule.
        Dim tbl As DataTable = CreateTableOutput()
        ' The default cutoff is three days from today. A valid FristenBis replaces it, whether it
        ' is earlier or later.
        Dim pFristenBis As Date = DateTime.Today.AddDays(3)
        If Validation.IsDate(f.FristenBis) Then
            pFristenBis = CType(f.FristenBis, Date)
        End If

        '       "DATSORT" ("DATSORT" invalid for *BESCHLUSSTERMIN
        For i As Integer = 0 To f.arModule.Length - 1

            Dim modulId As String = f.arModule(i)

            Dim dtMilestones As DataTable = Nothing
            ' In dashboard mode no milestone table is loaded, so the milestone lookup further down
            ' is skipped.
            If f.GetForDashboard Then
                'für Dashboard: Milestones durch COUNT
            Else
                dtMilestones = GetNextMilestones(True, modulId, connectString, "")
            End If

            Dim fieldFall As String = "FALLID"
            Dim fieldBereich As String = "BEREICH"
            Dim fieldUnterTitel As String = "BEZ2"
            Dim tblFall As String = "Pendenz"
            Dim tblPos As String = "PendenzPos"
            ' BAKO reads PenKopf/PenPos, the other modules Pendenz/PendenzPos. PEKO takes the
            ' subtitle from INFO2 instead of BEZ2.
            If modulId = "BAKO" Then
                tblFall = "PenKopf"
                tblPos = "PenPos"
            ElseIf modulId = "PEKO" Then
                fieldUnterTitel = "INFO2"
            End If

            Dim sql As String = "SELECT Verfahren.DATUM"
            sql &= ", Verfahren.BEREICH"
            sql &= ", Verfahren.FALLID"
            sql &= ", Verfahren.ZNR"
            sql &= ", Verfahren.MODUL"
            sql &= ", Verfahren.ID"
            sql &= ", KPunkt.BEZ"
            sql &= ", KPunkt.NOTIZ"
            sql &= ", KPunkt.FOLGE"
            sql &= "," & tblFall & ".REGORT As VERANTW"
            sql &= "," & tblFall & ".BEZ As FALLBEZ"
            sql &= "," & tblFall & "." & fieldUnterTitel & " AS UNTERTITEL"
            sql &= " FROM Verfahren"
            ' Together with the IS NULL condition further down, this LEFT JOIN keeps only steps
            ' that have no matching row in the position table.
            sql &= " LEFT JOIN  " & tblPos & " ON (Verfahren.BEREICH=" & tblPos & "."
            sql &= fieldBereich
            sql &= " AND Verfahren.FALLID=" & tblPos & "." & fieldFall
            sql &= " AND Verfahren.ZNR=" & tblPos & ".ZNR AND Verfahren.ID=" & tblPos & ".ID)"

            sql &= " INNER JOIN KPunkt ON (Verfahren.ID=KPunkt.ID"
            sql &= " AND Verfahren.MODUL=KPunkt.MODUL"
            sql &= " AND Verfahren.BEREICH=KPunkt.BEREICH)"

            ' For PEKO the case table is also joined on the area; other modules join on ID and ZNR
            ' only.
            If modulId = "PEKO" Then
                sql &= " INNER JOIN " & tblFall & " ON (Verfahren.FALLID=" & tblFall & ".ID AND Verfahren.ZNR=" & tblFall & ".ZNR"
                sql &= " AND Verfahren.BEREICH=" & tblFall & ".BEREICH)"
            Else
                sql &= " INNER JOIN " & tblFall & " ON (Verfahren.FALLID=" & tblFall & ".ID AND Verfahren.ZNR=" & tblFall & ".ZNR)"
            End If

            If f.GetForDashboard Then
                ' This inner join drops every case whose REGORT has no entry in MyInternCode.
                sql &= " INNER JOIN MyInternCode ON (" & tblFall & ".REGORT=MyInternCode.ID)"
            End If
            sql &= " WHERE Verfahren.MODUL='" & modulId & "'"
            ' Only steps in the Pendent status are listed.
            sql &= " AND Verfahren.STATUS='0'"
            ' Because DATSORT holds yyyy.MM.dd text, this string comparison keeps the steps due on
            ' or before the cutoff day.
            sql &= " AND Verfahren.DATSORT<='" & pFristenBis.ToString("yyyy.MM.dd") & "'"
            If f.GetForDashboard And f.UserLogin.Length <> 0 Then
                sql &= " AND MyInternCode.GRUPPE='VERTEILER'"
                sql &= " AND MyInternCode.OPTION5='" & f.UserLogin & "'"
            Else
                If f.Verantwortlich.Length Then
                    sql &= " AND " & tblFall & ".REGORT='" & f.Verantwortlich & "'"
                End If
            End If

            If f.FallBereichID.Length Then
                sql &= " AND Verfahren.BEREICH='" & f.FallBereichID & "'"
            End If

            If f.AufgabeText.Length Then
                ' Single quotes are doubled so the text stays inside the LIKE literal. The match
                ' is a substring search in KPunkt.NOTIZ.
                sql &= " AND KPunkt.NOTIZ LIKE '%" & f.AufgabeText.Replace("'", "''") & "%'"
            End If
            sql &= " AND " & tblPos & ".ID IS NULL"
            ' The earliest due step of each case comes first, which decides which step the
            ' one-per-case rule below keeps.
            sql &= " ORDER BY Verfahren.DATSORT ASC"
            Dim dt As DataTable = DataLayer.GetData(sql, Nothing, connectString, pt, "", Nothing)
            If dt IsNot Nothing Then
                ' Keys of the cases already emitted for this module, built as BEREICH & FALLID &
                ' ZNR with no separator.
                Dim alIDs As New ArrayList
                For Each dr As DataRow In dt.Rows

                    ' Rows without a valid DATUM are skipped and do not count as the case's entry.
                    If Validation.IsDate(dr("DATUM")) Then
                        Dim bereichID As String = gecko.runtime.Format.ToString(dr("BEREICH"))
                        Dim fallID As String = gecko.runtime.Format.ToString(dr("FALLID"))
                        Dim fallZnr As String = gecko.runtime.Format.ToString(dr("ZNR"))
                        Dim fallBez As String = gecko.runtime.Format.ToString(dr("FALLBEZ"))
                        Dim unterTitel As String = gecko.runtime.Format.ToString(dr("UNTERTITEL"))
                        Dim verantwortlich As String = gecko.runtime.Format.ToString(dr("VERANTW"))
                        ' An empty responsibility is shown as "N/A".
                        If verantwortlich.Length = 0 Then verantwortlich = "N/A"

                        Dim milestone As String = ""
                        If modulId = "PROJ" And Not f.GetForDashboard And dt.Columns.Contains("ZIELDATUM") Then
                            milestone = gecko.runtime.Format.ToString(dr("ZIELDATUM"))  'ZIELDATUM für PROJ
                        End If
                        Dim kpunktId As String = gecko.runtime.Format.ToString(dr("ID"))
                        Dim kpunktFolge As String = gecko.runtime.Format.ToString(dr("FOLGE"))

                        'IrrelevantID
                        If alIDs.Contains(bereichID & fallID & fallZnr) Then Continue For
                        Dim roAdd As Boolean = True
                        ' Termin rows of the case. For each Termin whose FOLGE sorts after this
                        ' step's FOLGE, this query's rows are searched for a step of the same case
                        ' after that Termin's FOLGE.
                        Dim di As DataTable = gecko.lib.Aufgaben.Termin.GetItems(modulId, fallID, fallZnr, bereichID, False, connectString)

                        If di IsNot Nothing Then
                            Dim fSort As String = gecko.runtime.Format.ToString(dr("FOLGE"))
                            For Each drDatum As DataRow In di.Rows
                                Dim datumFolge As String = gecko.runtime.Format.ToString(drDatum("FOLGE"))
                                If datumFolge > fSort Then
                                    Dim newFilter As String = "FALLID='" & fallID & "'"
                                    newFilter &= " AND ZNR='" & fallZnr & "'"
                                    newFilter &= " AND BEREICH='" & bereichID & "'"
                                    newFilter &= " AND FOLGE>'" & datumFolge & "'"
                                    Dim sel() As DataRow = dt.Select(newFilter)
                                    If sel.Length Then
                                        If Validation.IsDate(sel(0)("DATUM")) Then
                                            ' Only the first matching row is examined. The step is
                                            ' dropped when that later step is dated more than
                                            ' three days from today; this fixed offset does not
                                            ' follow FristenBis.
                                            If CType(sel(0)("DATUM"), Date) > DateTime.Today.AddDays(3) Then
                                                roAdd = False
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If

                        If roAdd Then
                            alIDs.Add(bereichID & fallID & fallZnr)

                            ' The due date is reformatted to dd.MM.yyyy, the same form used at the
                            ' start of the title.
                            Dim datumch As String = CType(dr("DATUM"), Date).ToString("dd.MM.yyyy")
                            Dim notizen As String = gecko.runtime.Format.ToString(dr("NOTIZ"))
                            If notizen.Length = 0 Then
                                ' When the step has no note, the step name is used instead.
                                notizen = gecko.runtime.Format.ToString(dr("BEZ"))
                            End If
                            ' Key fields joined with "¦" in the order module, area, case, ZNR,
                            ' step.
                            Dim query As String = modulId & "¦" & bereichID & "¦" & fallID & "¦" & fallZnr & "¦" & kpunktId

                            ' The title is the due date, a line break, and then a module-specific
                            ' label with the case ID.
                            Dim title As String = datumch & Environment.NewLine
                            If modulId = "BAKO" Then
                                title &= "Baugesuch " & fallID
                            ElseIf modulId = "PROJ" Then
                                title &= "Projekt " & fallID
                            Else
                                title &= gecko.lib.Registerkontrolle.Akte.GruppenBezeichnung(bereichID, False, False) & " " & fallID
                            End If

                            Dim row As DataRow = tbl.NewRow
                            row.Item("ModulID") = modulId
                            row.Item("QueryString") = query
                            row.Item("Title") = title
                            row.Item("Notizen") = notizen
                            row.Item("KPUNKTID") = kpunktId
                            row.Item("DATUM") = datumch
                            row.Item("FALLID") = fallID
                            row.Item("ZNR") = fallZnr
                            row.Item("BEREICH") = bereichID
                            row.Item("FALLBEZ") = fallBez
                            row.Item("UNTERTITEL") = unterTitel
                            row.Item("VERANTW") = verantwortlich
                            row.Item("MILESTONES") = milestone

                            ' Runs only when milestones were loaded, that is outside dashboard
                            ' mode, and then overwrites the value set above.
                            If dtMilestones IsNot Nothing Then
                                'Abstimmung der Milestones mit FOLGE / FALLID, ZNR / BEREICH, *INFO2 Beginn
                                Dim newFilter As String = "FALLID='" & fallID & "'"
                                newFilter &= " AND ZNR='" & fallZnr & "'"
                                newFilter &= " AND BEREICH='" & bereichID & "'"
                                ' Looks for a milestone of the same case whose FOLGE sorts after
                                ' the current step. Only the first row returned by Select is used,
                                ' and an empty string remains when nothing matches.
                                newFilter &= " AND FOLGE>'" & kpunktFolge & "'"
                                Dim sel() As DataRow = dtMilestones.Select(newFilter)
                                Dim msDatum As String = ""
                                For Each drm As DataRow In sel
                                    msDatum = gecko.runtime.Format.ToString(drm(DefTblMilestones.DATUM))
                                    Exit For
                                Next
                                row.Item("MILESTONES") = msDatum
                            End If
                            tbl.Rows.Add(row)
                        End If
                    End If
                Next
            End If
        Next
        ' Sets all added rows to the Unchanged state before they reach the caller.
        tbl.AcceptChanges()
        Return tbl
    End Function

    ''' <summary>
    ''' Column names must match the row.Item assignments in GetPendenteSchritte3. Every column holds
    ''' text, DATUM included.
    ''' </summary>
    Private Shared Function CreateTableOutput() As DataTable
        Dim res As New DataTable
        With res.Columns
            .Add("Notizen", Type.GetType("System.String"))
            .Add("ModulID", Type.GetType("System.String"))
            .Add("QueryString", Type.GetType("System.String"))
            .Add("Title", Type.GetType("System.String"))
            .Add("KPUNKTID", Type.GetType("System.String"))
            .Add("DATUM", Type.GetType("System.String"))
            .Add("FALLID", Type.GetType("System.String"))
            .Add("ZNR", Type.GetType("System.String"))
            .Add("BEREICH", Type.GetType("System.String"))
            .Add("FALLBEZ", Type.GetType("System.String"))
            .Add("UNTERTITEL", Type.GetType("System.String"))
            .Add("VERANTW", Type.GetType("System.String"))
            .Add("MILESTONES", Type.GetType("System.String"))
        End With
        Return res
    End Function


    ''' <summary>Sitzungstermin / Milestone des jeweiligen Verfahrensschritts</summary>
    Public Shared Function GetNextMilestones(ByVal pGetSitzungstermine As Boolean, ByVal modulID As String, ByVal connectString As String, Optional ByVal pBereichID As String = "") As DataTable
        ' AUFGABE values treated as session dates: BESCHLUSS and LEGISLATIVE.
        Dim annuss As String = "('BESCHLUSS'"
        annuss &= ",'LEGISLATIVE')"

        Dim tblPos As String = "PendenzPos"
        If modulID = "BAKO" Then
            tblPos = "PenPos"
        End If

        Dim fieldFall As String = "FALLID"
        Dim fieldBereich As String = "BEREICH"

        Dim sql As String = "SELECT Verfahren.DATUM, Verfahren.BEREICH"
        sql &= ", Verfahren.FALLID, Verfahren.ZNR"
        sql &= ", Verfahren.ID, Verfahren.MODUL"
        sql &= ", KPunkt.BEZ, KPunkt.FOLGE"
        sql &= " FROM Verfahren"

        ' Same filter as in GetPendenteSchritte3: combined with IS NULL below, only steps without
        ' a row in the position table are returned.
        sql &= " LEFT JOIN  " & tblPos & " ON (Verfahren.BEREICH=" & tblPos & "." & fieldBereich & ")"
        sql &= " And (Verfahren.FALLID=" & tblPos & "." & fieldFall & ")"
        sql &= " And (Verfahren.ZNR=" & tblPos & ".ZNR) And (Verfahren.ID=" & tblPos & ".ID)"

        sql &= " INNER JOIN KPunkt ON (Verfahren.ID=KPunkt.ID)"
        sql &= " And (Verfahren.MODUL=KPunkt.MODUL) And (Verfahren.BEREICH=KPunkt.BEREICH)"

        sql &= " WHERE Verfahren.MODUL='" & modulID & "'"
        If pBereichID.Length Then
            sql &= " And Verfahren.BEREICH='" & pBereichID & "'"
        End If

        sql &= " And " & tblPos & ".ID Is Null"

        ' True selects decision and legislative steps; False selects steps flagged as milestones
        ' with MSTEIN='J'.
        If pGetSitzungstermine Then
            sql &= " And KPunkt.AUFGABE IN " & annuss
        Else
            'MILESTONE gesetzt
            sql &= " And KPunkt.MSTEIN='J'"
        End If

        ' Sorted by case and then by DATSORT, so each case's rows appear together from earliest to
        ' latest.
        sql &= " ORDER BY Verfahren.BEREICH, Verfahren.FALLID, Verfahren.ZNR, Verfahren.DATSORT Asc"
        Dim tbl As DataTable = DataLayer.GetData(sql, Nothing, connectString, pt, "", Nothing)
        Return tbl
    End Function


    ''' <summary>
    ''' Formatiert den Schrittnamen für die Anzeige
    ''' </summary>
    ''' <param name="schrittName">Ursprünglicher Schrittname</param>
    ''' <param name="folgeNr">Folgenummer des Schritts</param>
    ''' <param name="params">CurrentParameter-Objekt</param>
    ''' <returns>Formatierter Schrittname</returns>
    Public Shared Function FormatVerfahrensschrittName(ByVal schrittName As String, ByVal folgeNr As String, ByVal params As gecko.lib.Karteien.Mandant.CurrentParameter) As String
        ' Appends at most one marker. The checks run in the order Bewilligung, Baubeginn, Ende, so
        ' if two parameters hold the same FOLGE only the first marker is added. A FOLGE that
        ' matches none returns the name unchanged.
        Dim result As String = schrittName
        Dim folgeNummer As String = folgeNr

        If folgeNummer = params.BakoBauBewilligung Then
            result &= " *** BEWILLIGUNG ***"
        ElseIf folgeNummer = params.BakoBauBeginn Then
            result &= " *** BAUBEGINN ***"
        ElseIf folgeNummer = params.BakoBauEnde Then
            result &= " *** BAUENDE ***"
        End If

        Return result
    End Function

    ''' <summary>DELETE</summary>
    Public Shared Function Delete(
        ByVal modulID As String,
        ByVal bereichID As String,
        ByVal fallID As String,
        ByVal fallZNR As String,
        ByVal kPunktID As String,
        ByVal connectString As String) As String

        ' The delete scope narrows with each non-empty argument. An empty ZNR deletes across every
        ' ZNR of the case, an empty kPunktID deletes all its steps, and BEREICH restricts the
        ' delete only for PEKO.
        Dim sql As String = "DELETE FROM Verfahren"
        sql &= " WHERE MODUL='" & modulID & "'"
        sql &= " AND FALLID='" & fallID & "'"
        If fallZNR.Length Then
            sql &= " AND ZNR='" & fallZNR & "'"
        End If
        If modulID = "PEKO" Then
            sql &= " And BEREICH='" & bereichID & "'"
        End If
        If kPunktID.Length Then
            sql &= " AND ID='" & kPunktID & "'"
        End If
        Dim err As gecko.runtime.DataLayer.DbOperationResult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql, connectString, pt)

        ' Empty on success; otherwise the DataLayer's error message is returned.
        Return err.ErrorMessage
    End Function

End Class

End Namespace
