' Manages orders stored as rows of type 'Z' in the Stamm table, each keyed by ID and BEREICH,
' together with their per-resource rates in ProjRessource. Shared functions on Auftrag build
' lookup lists, query orders and run multi-table operations such as copy, rename and delete. Those
' operations report through a two-element string array: element 0 holds the user message and
' element 1 the database message, and both are empty on success. Reads go through Items, which
' runs a query and turns each row into an Item held in an ItemsCollection. Item carries one order
' or one resource assignment and writes itself back with Save or SaveRessource, each of which
' edits the existing keyed row or adds a new one.
Imports gecko.lib.Runtime

Namespace Karteien
Public Class Auftrag

    ''' <summary>
    ''' Column names of the Stamm table that an order row uses; Save and CollectData refer to the
    ''' same columns by literal strings.
    ''' </summary>
    Public Structure DefTbl
        Public Const BEREICH As String = "BEREICH"
        Public Const TYP As String = "TYP"
        Public Const ID As String = "ID"
        Public Const BEZ As String = "BEZ"
        Public Const GULTIGVON As String = "GULTIGVON"
        Public Const GULTIGBIS As String = "GULTIGBIS"
        Public Const BUDGET As String = "BUDGET"
        Public Const STATUS As String = "STATUS"
        Public Const FIBUKTO As String = "FIBUKTO"
        Public Const GRUPPE1 As String = "GRUPPE1"
        Public Const GRUPPE2 As String = "GRUPPE2"
        Public Const GRUPPE4 As String = "GRUPPE4"
        Public Const GRUPPE5 As String = "GRUPPE5"
        Public Const KORE As String = "KORE"
        Public Const KONTO As String = "KONTO"
        Public Const VCODE As String = "VCODE"
        Public Const NOTIZ As String = "NOTIZ"
        Public Const BENUTZER As String = "BENUTZER"
        Public Const MDATUM As String = "MDATUM"
    End Structure

    ''' <summary>
    ''' Codes stored in the VCODE column; Item.Save writes Item.Gruppe there, cut to its first
    ''' character.
    ''' </summary>
    Public Structure Gruppe
        ' V - Verrechenbar (extern)
        ' I - Intern
        ' S - Strategisch
        ' X - Nachbearbeitung
        Public Const Verrechenbar As String = "V"
        Public Const Intern As String = "I"
        Public Const Strategisch As String = "S"
        Public Const Nachbearbeitung As String = "X"
    End Structure

    ''' <summary>
    ''' Codes stored in the STATUS column, ordered by progress; GetAufträge_TOCHECK treats 0 and 1
    ''' as active, and Item.Save falls back to 1 or 2 when no status is set.
    ''' </summary>
    Public Structure Status
        Public Const Eingeplant As String = "0"
        Public Const InBearbeitung As String = "1"
        Public Const Abgeschlossen As String = "2"
        Public Const Abgerechnet As String = "3"
    End Structure
    ''' <summary>
    ''' Builds the choice list of order groups for a selection control; the first entry, with an
    ''' empty key and "..." as text, is always present and stands for no selection.
    ''' </summary>
    Public Shared Function GruppenToList() As List(Of KeyValuePair(Of String, String))
        Dim lst As New List(Of KeyValuePair(Of String, String))

        lst.Add(New KeyValuePair(Of String, String)("", "..."))
        lst.Add(New KeyValuePair(Of String, String)(Gruppe.Verrechenbar, "Kundenaufträge"))
        lst.Add(New KeyValuePair(Of String, String)(Gruppe.Intern, "Interne Aufträge"))
        lst.Add(New KeyValuePair(Of String, String)(Gruppe.Strategisch, "Strategische Aufträge"))
        lst.Add(New KeyValuePair(Of String, String)(Gruppe.Nachbearbeitung, "Nachbearbeitung"))

        Return lst
    End Function

    ''' <summary>
    ''' Maps a status code to its German display name; any other value, including an empty string or
    ''' Nothing (which VB compares as empty), yields "Unbekannt".
    ''' </summary>
    Public Shared Function StatusName(ByVal statusID As String) As String
        Dim tmp As String = ""

        If statusID = Status.Eingeplant Then
            tmp = "Eingeplant"
        ElseIf statusID = Status.InBearbeitung Then
            tmp = "In Bearbeitung"
        ElseIf statusID = Status.Abgeschlossen Then
            tmp = "Abgeschlossen"
        ElseIf statusID = Status.Abgerechnet Then
            tmp = "Abgerechnet"
        Else
            tmp = "Unbekannt"
        End If

        Return tmp
    End Function

    ''' <summary>
    ''' Builds pairs of status code and display name in progress order, taking the names from
    ''' StatusName so both stay consistent; with addNotSelected the empty "..." entry comes first.
    ''' </summary>
    Public Shared Function StatusToList(ByVal addNotSelected As Boolean) As List(Of KeyValuePair(Of String, String))
        Dim lst As New List(Of KeyValuePair(Of String, String))

        If addNotSelected Then
            lst.Add(New KeyValuePair(Of String, String)("", "..."))
        End If

        lst.Add(New KeyValuePair(Of String, String)(Status.Eingeplant, StatusName(Status.Eingeplant)))
        lst.Add(New KeyValuePair(Of String, String)(Status.InBearbeitung, StatusName(Status.InBearbeitung)))
        lst.Add(New KeyValuePair(Of String, String)(Status.Abgeschlossen, StatusName(Status.Abgeschlossen)))
        lst.Add(New KeyValuePair(Of String, String)(Status.Abgerechnet, StatusName(Status.Abgerechnet)))

        Return lst
    End Function

    ''' <summary>
    ''' Returns the orders of one area as a table whose STATUS column holds display names instead of
    ''' codes, e.g. "1" becomes "In Bearbeitung"; with bOnlyAktive, rows that Check.RecIsGültig
    ''' rejects are dropped.
    ''' </summary>
    Public Shared Function GetItems(bereichID As String, bOnlyAktive As Boolean, connectString As String) As DataTable
        Dim strSQL As String
        Dim dt As DataTable

        strSQL = "SELECT ID"
        strSQL &= ", BEZ"
        strSQL &= ", GULTIGVON"
        strSQL &= ", GULTIGBIS"
        strSQL &= ", STATUS"
        strSQL &= ", BUDGET"
        strSQL &= " FROM Stamm"
        strSQL &= " WHERE TYP='Z'"
        strSQL &= " AND BEREICH='" & SqlText(bereichID) & "'"
        ' Rows with LC set to 'J' are treated as removed throughout this class and are left out
        ' here.
        strSQL &= " AND LC<>'J'"
        strSQL &= " ORDER BY ID"

        dt = gecko.lib.Data.Db.GetDataTable(strSQL, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
        If dt IsNot Nothing Then
            For Each dr As DataRow In dt.Rows
                ' Overwrites the code in place, so callers cannot read the raw status from this
                ' table afterwards.
                dr("STATUS") = StatusName(Check.IsVar(dr("STATUS")))
                If bOnlyAktive Then
                    ' Delete marks a loaded row instead of removing it, so the For Each over
                    ' dt.Rows keeps running; AcceptChanges below then drops the marked rows and
                    ' commits the STATUS rewrites.
                    If Not Check.RecIsGültig(dr, True, "") Then dr.Delete()
                End If
            Next
            dt.AcceptChanges()
        End If

        Return dt
    End Function

    ''' <summary>
    ''' Returns the orders of one area as myItems entries built from ID and BEZ, ordered by ID, for
    ''' list controls; includeEmptyAuswahl puts the "..." entry first, and checkGültig drops rows
    ''' that Check.RecIsGültig rejects.
    ''' </summary>
    Public Shared Function GetItems(bereichID As String, includeEmptyAuswahl As Boolean, checkGültig As Boolean, connectString As String) As ArrayList
        Dim arrList As New ArrayList
        Dim id As String
        Dim bez As String
        Dim dt As DataTable
        Dim bGültig As Boolean
        Dim strSQL As String

        If includeEmptyAuswahl Then
            arrList.Add(New myItems("", "...", ""))
        End If

        strSQL = "SELECT ID"
        strSQL &= ", BEZ"
        strSQL &= ", GULTIGVON"
        strSQL &= ", GULTIGBIS"
        strSQL &= " FROM Stamm"
        strSQL &= " WHERE TYP='Z'"
        strSQL &= " AND BEREICH='" & SqlText(bereichID) & "'"
        strSQL &= " AND LC<>'J'"
        strSQL &= " ORDER BY ID"

        dt = gecko.lib.Data.Db.GetDataTable(strSQL, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
        If dt IsNot Nothing Then
            For Each dr As DataRow In dt.Rows
                ' Without checkGültig every row is taken.
                bGültig = True
                If checkGültig Then bGültig = Check.RecIsGültig(dr, True, String.Empty)
                If bGültig Then
                    id = Check.IsVar(dr("ID"))
                    bez = Check.IsVar(dr("BEZ"))
                    arrList.Add(New myItems(id, bez, ""))
                End If
            Next
        End If

        Return arrList
    End Function

    ''' <summary>
    ''' Loads the full order with this ID in this area through Items and returns the first match, or
    ''' Nothing when none is found; TYP 'Z' is added to the filter by Read_TOCHECK.
    ''' </summary>
    Public Shared Function GetItem(ByVal pBereichID As String, ByVal pItemID As String, bOnlyAktive As Boolean, connectString As String) As Item
        Dim strSQL As String
        Dim objItem As Item = Nothing

        ' The filter is passed on as raw SQL, so each value is escaped here before it is embedded.
        strSQL = "Stamm.ID='" & SqlText(pItemID) & "'"
        strSQL &= " AND Stamm.BEREICH='" & SqlText(pBereichID) & "'"

        Dim objItems As New Items
        objItems.Read_TOCHECK(strSQL, "", connectString)
        If objItems.List IsNot Nothing AndAlso objItems.List.Count <> 0 Then
            objItem = objItems.List(0)

            ' An order counts as active when today lies between its begin and end dates; an empty
            ' or unparseable date leaves that side open. Example: a begin date after today, or an
            ' end date before today, turns the result into Nothing.
            If bOnlyAktive Then
                Dim bNotActive As Boolean = False
                If Check.IsDate(objItem.AuftragsBeginn) AndAlso CDate(objItem.AuftragsBeginn) > Today Then bNotActive = True
                If Check.IsDate(objItem.AuftragsEnde) AndAlso CDate(objItem.AuftragsEnde) < Today Then bNotActive = True
                If bNotActive Then objItem = Nothing
            End If
        End If

        Return objItem
    End Function


    ''' <summary>
    ''' True when at least one row of type 'Z' with this ID exists in the area and its LC is not
    ''' 'J'; an ID used only by rows marked 'J' is reported as free.
    ''' </summary>
    Public Shared ReadOnly Property IsExisting(strID As String, bereichID As String, connectString As String) As Boolean
        Get
            Dim strSQL As String
            Dim bExisting As Boolean = False
            Dim arrList As ArrayList

            strSQL = "SELECT LC FROM Stamm"
            strSQL &= " WHERE ID='" & SqlText(strID) & "'"
            strSQL &= " AND TYP='Z'"
            strSQL &= " AND BEREICH='" & SqlText(bereichID) & "'"
            strSQL &= " AND LC<>'J'"

            arrList = gecko.lib.Data.Db.LoadDataArray(strSQL, connectString)
            If arrList IsNot Nothing Then
                ' Count is an Integer, and a non-zero value converts to True in this condition.
                If arrList.Count Then bExisting = True
            End If

            Return bExisting
        End Get
    End Property

    ''' <summary>
    ''' Creates a new order under strID_New by reading the old order and saving it back with the new
    ''' ID, so every field of the Stamm row is carried over; only the Stamm row is copied, and
    ''' ProjRessource is not touched.
    ''' </summary>
    Public Shared Function Copy(strID_OLD As String, strID_New As String, bereichID As String, benutzerLogin As String, connectString As String) As String()
        Dim strReturn(1) As String
        Dim strWHERE As String
        Dim objItems As Items
        Dim objItem As Item
        Dim strMsg As String

        strReturn(0) = ""
        strReturn(1) = ""

        ' The checks run in order, and the first one that fails ends the call with only element 0
        ' set.
        If strID_OLD.Length = 0 Then
            strReturn(0) = "ID Auftrag OLD nicht definiert."
            Return strReturn
        End If

        If strID_New.Length = 0 Then
            strReturn(0) = "ID Auftrag NEW nicht definiert."
            Return strReturn
        End If

        If bereichID.Length = 0 Then
            strReturn(0) = "ID Bereich nicht definiert."
            Return strReturn
        End If

        ' Refusing an ID that already exists keeps Save below from editing that order instead of
        ' adding a new one.
        If Auftrag.IsExisting(strID_New, bereichID, connectString) = True Then
            strReturn(0) = "Identifikation '" & strID_New & "' bereits vorhanden."
            Return strReturn
        End If

        strWHERE = "Stamm.ID='" & SqlText(strID_OLD) & "'"
        strWHERE &= " AND Stamm.BEREICH='" & SqlText(bereichID) & "'"

        objItems = New Items
        objItems.Read_TOCHECK(strWHERE, "", connectString)

        ' A Nothing list and a count other than one both end the call, so a missing source order
        ' yields "Objekt nicht eindeutig".
        If objItems.List Is Nothing Then
            strReturn(0) = "iDataReader konnte nicht erstellt werden. Aktion abgebrochen."
            Return strReturn
        ElseIf objItems.List.Count <> 1 Then
            strReturn(0) = "Objekt nicht eindeutig. Aktion abgebrochen."
            Return strReturn
        End If

        objItem = New Item
        ' The list entry itself is reused; changing its ID turns it into the new record before
        ' Save chooses between edit and add by key.
        objItem = objItems.List(0)
        objItem.ID = strID_New

        ' A non-empty message from Save means failure; element 1 then carries that message.
        strMsg = objItem.Save(benutzerLogin, connectString)
        If strMsg.Length Then
            strReturn(0) = "Auftrag konnte nicht kopiert werden."
            strReturn(1) = strMsg
            Return strReturn
        End If

        Return strReturn
    End Function

    ''' <summary>
    ''' Removes an order in three steps: refuse when active records reference it, delete its rows in
    ''' the dependent tables, then delete its Stamm row. A failure in any step ends the call, and
    ''' the work done by earlier steps stays in place.
    ''' </summary>
    Public Shared Function Delete(vAuftragsID As String, vBereichID As String, connectString As String) As String()
        Dim strReturn(1) As String
        Dim strMsg As String
        Dim arrFields As String()
        Dim arrValues As String()

        strReturn(0) = ""
        strReturn(1) = ""

        If vAuftragsID.Length = 0 Then
            strReturn(0) = "ID Auftrag nicht definiert."
            Return strReturn
        End If

        If vBereichID.Length = 0 Then
            strReturn(0) = "ID Bereich nicht definiert."
            Return strReturn
        End If

        ' Checked before anything is deleted, so an order with hours, postings or invoices keeps
        ' all its rows.
        If HasReferenzItems(vBereichID, vAuftragsID, connectString) Then
            strReturn(0) = "Auf Auftrag " & vAuftragsID & " sind Referenzen vorhanden. Satz kann nicht entfernt werden."
            Return strReturn
        End If

        strMsg = DeleteFolgeTabellen(vAuftragsID, vBereichID, connectString)
        If strMsg.Length Then
            strReturn(0) = vAuftragsID & " konnte in mind. einer Tabelle nicht gelöscht werden."
            strReturn(1) = strMsg
            Return strReturn
        End If

        ' Parallel field and value arrays. The Stamm row is matched on ID, TYP 'Z' and BEREICH, so
        ' rows of other types with the same ID are kept.
        ReDim arrFields(2)
        ReDim arrValues(2)

        arrFields(0) = "ID"
        arrFields(1) = "TYP"
        arrFields(2) = "BEREICH"

        arrValues(0) = vAuftragsID
        arrValues(1) = "Z"
        arrValues(2) = vBereichID

        strMsg = gecko.lib.Data.Db.RecDel("Stamm", arrFields, arrValues, connectString)
        If strMsg.Length Then
            strReturn(0) = vAuftragsID & " konnte in der Datenbank nicht gelöscht werden."
            strReturn(1) = strMsg
            Return strReturn
        End If

        Return strReturn
    End Function

    ''' <summary>
    ''' Deletes the rows of this order in StdSatz and ProjRessource and skips a table that does not
    ''' exist in the connected database. Returns the first error message, or an empty string once
    ''' every table has succeeded.
    ''' </summary>
    Private Shared Function DeleteFolgeTabellen(auftragID As String, bereichID As String, connectString As String) As String
        Dim strMsg As String
        Dim i As Integer
        Dim strTable() As String

        ' ReDim with upper bound 1 gives two slots; adding a table means raising the bound with
        ' it.
        ReDim strTable(1)
        strTable(0) = "StdSatz"
        strTable(1) = "ProjRessource"

        For i = 0 To strTable.Length - 1
            If gecko.lib.Data.Db.TableExists(strTable(i), connectString, Nothing) Then
                strMsg = "DELETE FROM " & strTable(i)
                strMsg &= " Where AUFTRAG='" & SqlText(auftragID) & "'"
                strMsg &= " And BEREICH='" & SqlText(bereichID) & "'"

                ' strMsg is reused: it holds the statement first and the execution result
                ' afterwards, where an empty string means success.
                strMsg = gecko.lib.Data.Db.DbsExecuteNoneQuery(strMsg, connectString)
                If strMsg.Length Then
                    Return strMsg
                End If
            End If
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' True as soon as one of Stunden, Buchung or Faktura holds a row for this order and area whose
    ''' LC is not 'J'. Missing tables are skipped, and rows marked 'J' do not block deletion.
    ''' </summary>
    Private Shared Function HasReferenzItems(bereichID As String, strID As String, connectString As String) As Boolean
        Dim arrTables() As String
        Dim strSQL As String
        Dim arrList As ArrayList
        Dim i As Integer

        ReDim arrTables(2)
        arrTables(0) = "Stunden"
        arrTables(1) = "Buchung"
        arrTables(2) = "Faktura"

        For i = 0 To arrTables.Length - 1
            If gecko.lib.Data.Db.TableExists(arrTables(i), connectString, Nothing) Then
                strSQL = "Select LC From " & arrTables(i)
                strSQL &= " Where AUFTRAG='" & SqlText(strID) & "'"
                strSQL &= " And BEREICH='" & SqlText(bereichID) & "'"
                strSQL &= " And LC<>'J'"

                arrList = gecko.lib.Data.Db.LoadDataArray(strSQL, connectString)
                If arrList IsNot Nothing Then
                    If arrList.Count Then Return True
                End If
            End If

        Next

        Return False
    End Function

    ''' <summary>
    ''' Removes the assignment of one resource to an order in ProjRessource, matched on all three
    ''' keys. Returns a validation message or whatever RecDel reports, where an empty string means
    ''' success.
    ''' </summary>
    Public Shared Function DeleteRessource(vAuftragsID As String, vBereichID As String, vRessourceID As String, connectString As String) As String
        Dim strMsg As String
        Dim arrFields As String()
        Dim arrValues As String()

        If vAuftragsID.Length = 0 Then
            Return "ID Auftrag nicht definiert"
        End If

        If vBereichID.Length = 0 Then
            Return "ID Bereich nicht definiert"
        End If


        If vRessourceID.Length = 0 Then
            Return "ID Ressource nicht definiert"
        End If

        ReDim arrFields(2)
        ReDim arrValues(2)

        arrFields(0) = "AUFTRAG"
        arrFields(1) = "BEREICH"
        arrFields(2) = "RESSOURCE"

        arrValues(0) = vAuftragsID
        arrValues(1) = vBereichID
        arrValues(2) = vRessourceID

        strMsg = gecko.lib.Data.Db.RecDel("ProjRessource", arrFields, arrValues, connectString)

        Return strMsg
    End Function

    ''' <summary>
    ''' Changes an order's ID and the references to it: first the AUFTRAG column in six tables, then
    ''' favorites stored in Settings, and last the ID of the Stamm row itself. Fails early when an
    ''' ID is empty or the new ID already exists in the area; whether the old ID exists is not
    ''' checked.
    ''' </summary>
    Public Shared Function Rename(strBereichID As String, strID_Old As String, strID_New As String, connectString As String) As String()
        Dim strReturn(1) As String
        Dim strMsg As String
        Dim strTable() As String
        Dim strSQL As String
        Dim i As Integer

        strReturn(0) = ""
        strReturn(1) = ""

        If strBereichID.Length = 0 Then
            strReturn(0) = "BEREICH Auftrag nicht definiert."
            Return strReturn
        End If

        If strID_Old.Length = 0 Then
            strReturn(0) = "ID Auftrag ALT nicht definiert."
            Return strReturn
        End If

        If strID_New.Length = 0 Then
            strReturn(0) = "ID Auftrag NEU nicht definiert."
            Return strReturn
        End If

        If Auftrag.IsExisting(strID_New, strBereichID, connectString) = True Then
            strReturn(0) = "Auftrag " & strID_New & " besteht bereits."
            Return strReturn
        End If

        ' Stamm is in this list too, so this updates the AUFTRAG column of other Stamm rows that
        ' point to the order, while the order's own ID changes only in the final statement below.
        ReDim strTable(5)
        strTable(0) = "Buchung"
        strTable(1) = "Stunden"
        strTable(2) = "Faktura"
        strTable(3) = "StdSatz"
        strTable(4) = "Stamm"
        strTable(5) = "ProjRessource"

        ' The first failing table ends the call; tables updated before it keep the new AUFTRAG
        ' value while the Stamm ID is still the old one.
        For i = 0 To strTable.Length - 1
            If gecko.lib.Data.Db.DbTableExists(strTable(i), connectString) Then
                strSQL = "UPDATE " & strTable(i)
                strSQL &= " Set AUFTRAG='" & SqlText(strID_New) & "'"
                strSQL &= " Where AUFTRAG='" & SqlText(strID_Old) & "'"
                strSQL &= " And BEREICH='" & SqlText(strBereichID) & "'"

                strMsg = gecko.lib.Data.Db.DbsExecuteNoneQuery(strSQL, connectString)
                If strMsg.Length Then
                    strReturn(0) = "Rename: AUFTRAG konnte in der Tabelle " & strTable(i) & " nicht aktualisiert werden."
                    strReturn(1) = strMsg
                    Return strReturn
                End If
            End If
        Next

        ' Favorites are found by their stored value under register Favoriten and entry StammZ.
        strSQL = "Update Settings"
        strSQL &= " Set WERT='" & SqlText(strID_New) & "'"
        strSQL &= " Where WERT='" & SqlText(strID_Old) & "'"
        strSQL &= " And REGISTER='Favoriten'"
        strSQL &= " And EINTRAG='StammZ'"
        strMsg = gecko.lib.Data.Db.DbsExecuteNoneQuery(strSQL, connectString)

        ' Only an error of this Stamm statement is returned.
        strSQL = "Update Stamm"
        strSQL &= " Set ID='" & SqlText(strID_New) & "'"
        strSQL &= " Where ID='" & SqlText(strID_Old) & "'"
        strSQL &= " And BEREICH='" & SqlText(strBereichID) & "'"
        strSQL &= " And TYP='Z'"

        strMsg = gecko.lib.Data.Db.DbsExecuteNoneQuery(strSQL, connectString)
        If strMsg.Length Then
            strReturn(0) = "Rename: ID konnte in der Tabelle Stamm nicht aktualisiert werden."
            strReturn(1) = strMsg
        End If

        Return strReturn
    End Function

    ''' <summary>
    ''' Returns actual costs per order for an area: first the sums of MENGE times ANSATZ from
    ''' Stunden, then the sums of BETRAG from Faktura merged into the same table, both over rows
    ''' whose LC is not 'J'. Returns Nothing when the Stunden query fails, even if Faktura holds
    ''' data.
    ''' </summary>
    Public Shared Function GetKostenIST(vBereichID As String, vConnectString As String) As DataTable
        Dim tmpSql As String
        Dim dt As DataTable
        Dim x As DataTable = Nothing
        Dim mSumKosten As Double = 0

        tmpSql = "Select AUFTRAG, Sum(MENGE * ANSATZ) As Kosten From Stunden"
        tmpSql += " Where BEREICH='" & SqlText(vBereichID) & "'"
        tmpSql += " And LC<>'J'"
        tmpSql += " Group By AUFTRAG Order By AUFTRAG"
        dt = gecko.lib.Data.Db.GetDataTable(tmpSql, vConnectString, gecko.lib.Data.Db.ConnectionType.Missing)
        If Not dt Is Nothing Then
            x = dt

            tmpSql = "Select AUFTRAG, Sum(BETRAG) As Kosten From Faktura"
            tmpSql += " Where BEREICH='" & SqlText(vBereichID) & "'"
            tmpSql += " And LC<>'J'"
            tmpSql += " Group By AUFTRAG Order By AUFTRAG"
            dt = gecko.lib.Data.Db.GetDataTable(tmpSql, vConnectString, gecko.lib.Data.Db.ConnectionType.Missing)
            If Not dt Is Nothing Then
                ' Both results have the columns AUFTRAG and Kosten, so the merge adds rows rather
                ' than columns. Unless the table carries a primary key, an order with both hours
                ' and invoices appears twice, e.g. 1200 from Stunden and 300 from Faktura as
                ' separate rows.
                x.Merge(dt)
            End If
        End If

        Return x
    End Function

    ''' <summary>
    ''' Sums the unbooked value of one order. It adds hours times rate on accounts of type 'K' with
    ''' VCODE 'V' or 'Y' to invoice amounts with VCODE 'V'; in both, VERBUCHT and LC must not be
    ''' 'J'. Example: 10 hours at 120 plus an open invoice amount of 300 gives 1500.
    ''' </summary>
    Public Shared Function OffeneArbeiten(bereichID As String, auftragID As String, connectString As String) As Double
        Dim strSQL As String
        Dim mKosten As String
        Dim arrList As ArrayList
        Dim mOffeneArbeit As Double = 0

        strSQL = "Select Sum(Stunden.MENGE * Stunden.ANSATZ) As Kosten"
        strSQL &= " From Stunden, Stamm"
        ' Joins each hour row to the Stamm account it was booked on (KONTO equal to ID within the
        ' same area) to read that account's type and VCODE.
        strSQL &= " Where (Stunden.BEREICH = Stamm.BEREICH) And (Stunden.KONTO = Stamm.ID)"
        strSQL &= " And Stamm.TYP='K'"
        strSQL &= " And Stamm.VCODE In ('V', 'Y')"
        strSQL &= " And Stunden.VERBUCHT<>'J'"
        strSQL &= " And Stunden.LC<>'J'"
        strSQL &= " And Stunden.BEREICH='" & SqlText(bereichID) & "'"
        strSQL &= " And Stunden.AUFTRAG='" & SqlText(auftragID) & "'"

        arrList = gecko.lib.Data.Db.LoadDataArray(strSQL, connectString)
        If arrList IsNot Nothing Then
            If arrList.Count Then
                mKosten = Check.IsVar(arrList(0))
                ' Only a numeric result is added; a non-numeric one, such as the value of a sum
                ' over no rows, leaves the total unchanged.
                If Check.IsNumeric(mKosten) Then mOffeneArbeit = CDbl(mKosten)
            End If
        End If

        strSQL = "Select Sum(Faktura.BETRAG) As Kosten"
        strSQL &= " From Faktura"
        strSQL &= " Where Faktura.VCODE='V'"
        strSQL &= " And Faktura.VERBUCHT<>'J'"
        strSQL &= " And Faktura.LC<>'J'"
        strSQL &= " And Faktura.BEREICH='" & SqlText(bereichID) & "'"
        strSQL &= " And Faktura.AUFTRAG='" & SqlText(auftragID) & "'"

        arrList = gecko.lib.Data.Db.LoadDataArray(strSQL, connectString)
        If arrList IsNot Nothing Then
            If arrList.Count Then
                mKosten = Check.IsVar(arrList(0))
                If Check.IsNumeric(mKosten) Then mOffeneArbeit += CDbl(mKosten)
            End If
        End If

        Return mOffeneArbeit
    End Function

    ''' <summary>
    ''' Lists orders for overviews, ordered by area and ID, with optional filters. An empty
    ''' bereichID means all areas and an empty projLeiter means any project lead; the status filter
    ''' follows the rule below.
    ''' </summary>
    Public Shared Function GetAufträge_TOCHECK(bereichID As String, auftragStatus As String, projLeiter As String, onlyAktiveAufträge As Boolean, connectString As String) As DataTable
        Dim strSQL As String
        Dim dt As DataTable

        strSQL = "SELECT ID"
        strSQL &= ", BEZ"
        strSQL &= ", BEREICH"
        strSQL &= ", GULTIGVON"
        strSQL &= ", GULTIGBIS"
        strSQL &= " FROM Stamm"
        strSQL &= " WHERE TYP='Z'"
        If bereichID.Length Then strSQL &= " AND BEREICH='" & SqlText(bereichID) & "'"
        ' An explicit status wins over onlyAktiveAufträge; only without one does the flag limit
        ' the list to codes 0 and 1, Eingeplant and In Bearbeitung.
        If auftragStatus.Length = 0 Then
            If onlyAktiveAufträge Then strSQL &= " AND STATUS IN ('0','1')"
        Else
            strSQL &= " AND STATUS='" & SqlText(auftragStatus) & "'"
        End If
        ' GRUPPE2 is the column that Item reads as Projektleiter.
        If projLeiter.Length Then strSQL &= " AND GRUPPE2='" & SqlText(projLeiter) & "'"
        strSQL &= " AND LC<>'J'"
        strSQL &= " ORDER BY BEREICH, ID"

        dt = gecko.lib.Data.Db.GetDataTable(strSQL, connectString, gecko.lib.Data.Db.ConnectionType.Missing)

        Return dt
    End Function

    ''' <summary>
    ''' Each of these read-only properties looks up one Stamm column of the order through GetValue,
    ''' and every read calls it again.
    ''' </summary>
    Public Shared ReadOnly Property KoreKontierung(strID As String, bereichID As String, connectString As String) As String
        Get
            Dim strValue As String = GetValue("KORE", strID, bereichID, connectString)
            Return strValue
        End Get
    End Property

    Public Shared ReadOnly Property KoreKonto(strID As String, bereichID As String, connectString As String) As String
        Get
            Dim strValue As String = GetValue("KONTO", strID, bereichID, connectString)
            Return strValue
        End Get
    End Property

    Public Shared ReadOnly Property Bezeichnung(strID As String, bereichID As String, connectString As String) As String
        Get
            Dim strValue As String = GetValue("BEZ", strID, bereichID, connectString)
            Return strValue
        End Get
    End Property

    ''' <summary>
    ''' The debtor is stored in GRUPPE1, the same column that Item maps to Debitor.
    ''' </summary>
    Public Shared ReadOnly Property DebitorID(strID As String, bereichID As String, connectString As String) As String
        Get
            Dim strValue As String = GetValue("GRUPPE1", strID, bereichID, connectString)
            Return strValue
        End Get
    End Property

    Public Shared ReadOnly Property StatusAktuell(strID As String, bereichID As String, connectString As String) As String
        Get
            Dim strValue As String = GetValue("STATUS", strID, bereichID, connectString)
            Return strValue
        End Get
    End Property

    ''' <summary>
    ''' Reads one column of the type 'Z' Stamm row with this ID and area through Basis.GetValue,
    ''' passing an empty string as the default.
    ''' </summary>
    Private Shared Function GetValue(strColumnBEZ As String, strID As String, bereichID As String, connectString As String) As String
        Dim strDefault As String = ""
        Dim strValue As String = Basis.GetValue(Basis.typeOfKartei.Stamm, strColumnBEZ, strID, strDefault, connectString, "Z", bereichID)
        Return strValue
    End Function

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal, e.g. a'b becomes
    ''' a''b.
    ''' </summary>
    Private Shared Function SqlText(value As String) As String
        Return Replace(value, "'", "''")
    End Function


    ''' <summary>
    ''' Holds the result of reads; List starts as an empty collection, and the setter allows
    ''' replacing it.
    ''' </summary>
    Public Class Items
        Private _items As New ItemsCollection

        Public Property List() As ItemsCollection
            Get
                Return _items
            End Get
            Set(ByVal value As ItemsCollection)
                _items = value
            End Set
        End Property

        ''' <summary>
        ''' Loads order rows from Stamm into List. filterExpression is raw SQL appended after WHERE,
        ''' so callers escape values with SqlText; TYP='Z' is always added, and an empty
        ''' sortExpression sorts by ID. No LC condition is applied here, so rows come back whatever
        ''' their LC value.
        ''' </summary>
        Public Sub Read_TOCHECK(filterExpression As String, sortExpression As String, connectString As String)
            Dim strOrderBy As String
            Dim strSQL As String
            Dim dt As DataTable
            Dim newItem As Item

            strOrderBy = sortExpression
            If strOrderBy.Length = 0 Then strOrderBy = "ID"

            strSQL = "SELECT * FROM Stamm"
            If filterExpression.Length Then
                strSQL &= " WHERE " & filterExpression
                strSQL &= " AND TYP='Z'"
            Else
                strSQL &= " WHERE TYP='Z'"
            End If
            strSQL &= " ORDER BY " & strOrderBy

            dt = gecko.lib.Data.Db.GetDataTable(strSQL, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
            If dt IsNot Nothing Then
                For Each dr As DataRow In dt.Rows
                    newItem = New Item(dr, False)
                    ' Rows are appended to List, not replaced. Calling a read twice on the same Items
                    ' doubles the entries.
                    List.Add(newItem)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Loads resource assignments from ProjRessource into List as Items with only the order,
        ''' area, resource, rate and change stamps filled. Without a filter, all assignments are
        ''' read, sorted by area, order and resource by default.
        ''' </summary>
        Public Sub ReadProjRessourcen(ByVal filterExpression As String, ByVal sortExpression As String, connectString As String)
            Dim strOrderBy As String
            Dim strSQL As String
            Dim dt As DataTable
            Dim newItem As Item

            strOrderBy = sortExpression

            If strOrderBy.Length = 0 Then strOrderBy = "BEREICH, AUFTRAG, RESSOURCE"

            strSQL = "Select * From ProjRessource"
            If filterExpression.Length Then
                strSQL = strSQL & " Where " & filterExpression
            End If
            strSQL = strSQL & " Order By " & strOrderBy

            dt = gecko.lib.Data.Db.GetDataTable(strSQL, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
            If dt IsNot Nothing Then
                For Each dr As DataRow In dt.Rows
                    newItem = New Item(dr, True)
                    List.Add(newItem)
                Next
            End If

        End Sub

    End Class

    ''' <summary>
    ''' Typed list of Item built on CollectionBase; the indexer casts the stored object back to
    ''' Item, and Add is Friend, so only this assembly can append.
    ''' </summary>
    Public Class ItemsCollection
        Inherits CollectionBase

        Default Public Property Item(ByVal index As Integer) As Auftrag.Item
            Get
                Return CType(List(index), Auftrag.Item)
            End Get
            Set(ByVal Value As Auftrag.Item)
                List(index) = Value
            End Set
        End Property

        Friend Function Add(ByVal value As Auftrag.Item) As Integer
            Return (List.Add(value))
        End Function
    End Class

    ''' <summary>
    ''' One order as read from or written to Stamm, or one resource assignment of ProjRessource;
    ''' which fields carry data depends on the constructor used. TYP is fixed to 'Z'.
    ''' </summary>
    Public Class Item
        Private Const _typ As String = "Z"
        Private _id As String = String.Empty
        Private _bereich As String = String.Empty
        Private _bez As String = String.Empty
        Private _beginn As String = String.Empty
        Private _ende As String = String.Empty
        ''' <summary>
        ''' Budget and rate are kept as numbers and exposed as formatted text through their
        ''' properties.
        ''' </summary>
        Private _budget As Double = 0
        Private _fibukonto As String = String.Empty
        Private _debitor As String = String.Empty
        Private _projektLeitung As String = String.Empty
        Private _projektVerantwortung As String = String.Empty
        Private _sachbearbeiter As String = String.Empty
        Private _status As String = String.Empty
        Private _koreTyp As String = String.Empty
        Private _koreKonto As String = String.Empty
        Private _notiz As String = String.Empty
        Private _gruppe As String = String.Empty
        Private _ressourceID As String = String.Empty
        Private _ressourceStdSatz As Double = 0
        ''' <summary>
        ''' Filled only from the row's MDATUM and BENUTZER columns, with no setter; Save does not
        ''' write them.
        ''' </summary>
        Private _mutiertAm As String
        Private _mutiertDurch As String

        ''' <summary>
        ''' Creates an empty order whose fields are set through the properties before Save.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Property ID() As String
            Get
                Return _id
            End Get
            Set(ByVal value As String)
                _id = value
            End Set
        End Property

        Public Property Bezeichnung() As String
            Get
                Return _bez
            End Get
            Set(ByVal value As String)
                _bez = value
            End Set
        End Property

        ''' <summary>
        ''' Text view of the budget: the getter formats with group separators and two decimals in
        ''' the current culture, e.g. 1234.5 as "1,234.50" under an English culture, and the setter
        ''' stores 0 for text that Check.IsNumeric rejects.
        ''' </summary>
        Public Property Budget() As String
            Get
                Return _budget.ToString("#,##0.00")
            End Get
            Set(ByVal value As String)
                _budget = 0
                If Check.IsNumeric(value) Then _budget = Convert.ToDouble(value)
            End Set
        End Property

        ''' <summary>
        ''' The setter stores valid dates as dd.MM.yyyy text and anything else as empty; values
        ''' loaded by CollectData bypass it and keep the database text.
        ''' </summary>
        Public Property AuftragsBeginn() As String
            Get
                Return _beginn
            End Get
            Set(ByVal value As String)
                If Check.IsDate(value) Then
                    _beginn = CDate(value).ToString("dd.MM.yyyy")
                Else
                    _beginn = ""
                End If
            End Set
        End Property

        ''' <summary>
        ''' Same handling as AuftragsBeginn; an empty end date also makes Save default the status to
        ''' "1".
        ''' </summary>
        Public Property AuftragsEnde() As String
            Get
                Return _ende
            End Get
            Set(ByVal value As String)
                If Check.IsDate(value) Then
                    _ende = CDate(value).ToString("dd.MM.yyyy")
                Else
                    _ende = ""
                End If
            End Set
        End Property

        ''' <summary>
        ''' The group code written to VCODE, see Auftrag.Gruppe; Save keeps only its first
        ''' character.
        ''' </summary>
        Public Property Gruppe() As String
            Get
                Return _gruppe
            End Get
            Set(ByVal value As String)
                _gruppe = value
            End Set
        End Property

        Public Property FibuKonto() As String
            Get
                Return _fibukonto
            End Get
            Set(ByVal value As String)
                _fibukonto = value
            End Set
        End Property

        Public Property Debitor() As String
            Get
                Return _debitor
            End Get
            Set(ByVal value As String)
                _debitor = value
            End Set
        End Property

        Public Property Projektleiter() As String
            Get
                Return _projektLeitung
            End Get
            Set(ByVal value As String)
                _projektLeitung = value
            End Set
        End Property

        Public Property ProjektVerantwortung() As String
            Get
                Return _projektVerantwortung
            End Get
            Set(ByVal value As String)
                _projektVerantwortung = value
            End Set
        End Property

        Public Property Sachbearbeiter() As String
            Get
                Return _sachbearbeiter
            End Get
            Set(ByVal value As String)
                _sachbearbeiter = value
            End Set
        End Property

        ''' <summary>
        ''' Status code as stored, see Auftrag.Status; it is not translated to a name here.
        ''' </summary>
        Public Property AuftragsStatus() As String
            Get
                Return _status
            End Get
            Set(ByVal value As String)
                _status = value
            End Set
        End Property

        ''' <summary>
        ''' The KORE value that Save pairs with KoreKonto; see the rule applied in Save.
        ''' </summary>
        Public Property KoreTyp() As String
            Get
                Return _koreTyp
            End Get
            Set(ByVal value As String)
                _koreTyp = value
            End Set
        End Property

        Public Property KoreKonto() As String
            Get
                Return _koreKonto
            End Get
            Set(ByVal value As String)
                _koreKonto = value
            End Set
        End Property

        Public Property Bereich() As String
            Get
                Return _bereich
            End Get
            Set(ByVal value As String)
                _bereich = value
            End Set
        End Property

        Public Property Bemerkung() As String
            Get
                Return _notiz
            End Get
            Set(ByVal value As String)
                _notiz = value
            End Set
        End Property

        ''' <summary>
        ''' ProjRessourceID and ProjRessourceStdSatz are filled by CollectDataProjRessource and
        ''' written by SaveRessource.
        ''' </summary>
        Public Property ProjRessourceID() As String
            Get
                Return _ressourceID
            End Get
            Set(ByVal value As String)
                _ressourceID = value
            End Set
        End Property

        ''' <summary>
        ''' Same text conversion as Budget, applied to the VSATZ rate of a resource assignment.
        ''' </summary>
        Public Property ProjRessourceStdSatz() As String
            Get
                Return _ressourceStdSatz.ToString("#,##0.00")
            End Get
            Set(ByVal value As String)
                _ressourceStdSatz = 0
                If Check.IsNumeric(value) Then _ressourceStdSatz = Convert.ToDouble(value)
            End Set
        End Property

        ''' <summary>
        ''' Value of MDATUM as read; Nothing for an item built with the empty constructor.
        ''' </summary>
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

        ''' <summary>
        ''' Loads the order with this ID and area. When the query does not return exactly one row,
        ''' every field keeps its default, so callers can test ID for an empty string.
        ''' </summary>
        Public Sub New(strID As String, strBereichID As String, connectString As String)
            Dim strWHERE As String
            Dim objItems As Items
            Dim objItem As Item

            strWHERE = "Stamm.ID='" & SqlText(strID) & "'"
            strWHERE &= " AND Stamm.BEREICH='" & SqlText(strBereichID) & "'"

            objItems = New Items
            objItems.Read_TOCHECK(strWHERE, "", connectString)

            If objItems IsNot Nothing AndAlso objItems.List.Count = 1 Then
                objItem = objItems.List(0)

                ' Copying through the properties runs their setters, so dates come out as
                ' dd.MM.yyyy and the budget passes through its formatted text and back.
                ID = objItem.ID
                Bezeichnung = objItem.Bezeichnung
                AuftragsBeginn = objItem.AuftragsBeginn
                AuftragsEnde = objItem.AuftragsEnde
                AuftragsStatus = objItem.AuftragsStatus
                Budget = objItem.Budget
                FibuKonto = objItem.FibuKonto
                Gruppe = objItem.Gruppe
                Debitor = objItem.Debitor
                Projektleiter = objItem.Projektleiter
                ProjektVerantwortung = objItem.ProjektVerantwortung
                Sachbearbeiter = objItem.Sachbearbeiter
                KoreTyp = objItem.KoreTyp
                KoreKonto = objItem.KoreKonto
                Bereich = objItem.Bereich
                Bemerkung = objItem.Bemerkung

                ' The change stamps have no setter, so they are copied field to field.
                _mutiertAm = objItem.MutiertAm
                _mutiertDurch = objItem.MutiertDurch
            End If
        End Sub

        ''' <summary>
        ''' Used by Items to build an item from a query row. The flag picks the column mapping of
        ''' ProjRessource or of Stamm, and a row of the other table would lack the columns that
        ''' mapping reads.
        ''' </summary>
        Friend Sub New(dr As DataRow, pProjRessourcen As Boolean)
            If pProjRessourcen Then
                CollectDataProjRessource(dr)
            Else
                CollectData(dr)
            End If
        End Sub

        ''' <summary>
        ''' Maps Stamm columns to fields with these pairs: VCODE to Gruppe, GRUPPE1 to Debitor,
        ''' GRUPPE2 to Projektleiter, GRUPPE4 to Sachbearbeiter and GRUPPE5 to ProjektVerantwortung.
        ''' Save writes them back in the same pairing.
        ''' </summary>
        Private Sub CollectData(dr As DataRow)
            _id = Check.IsVar(dr("ID"))
            _bez = Check.IsVar(dr("BEZ"))
            _beginn = Check.IsVar(dr("GULTIGVON"))
            _ende = Check.IsVar(dr("GULTIGBIS"))
            _status = Check.IsVar(dr("STATUS"))
            _fibukonto = Check.IsVar(dr("FIBUKTO"))
            _gruppe = Check.IsVar(dr("VCODE"))
            _debitor = Check.IsVar(dr("GRUPPE1"))
            _projektLeitung = Check.IsVar(dr("GRUPPE2"))
            _sachbearbeiter = Check.IsVar(dr("GRUPPE4"))
            _projektVerantwortung = Check.IsVar(dr("GRUPPE5"))
            _koreTyp = Check.IsVar(dr("KORE"))
            _koreKonto = Check.IsVar(dr("KONTO"))
            _bereich = Check.IsVar(dr("BEREICH"))
            _notiz = Check.IsVar(dr("NOTIZ"))
            ' The budget is taken only when Check.IsDouble accepts the value; otherwise it stays
            ' 0.
            If Check.IsDouble(dr("BUDGET")) Then _budget = CDbl(dr("BUDGET"))

            _mutiertAm = Check.IsVar(dr("MDATUM"))
            _mutiertDurch = Check.IsVar(dr("BENUTZER"))
        End Sub

        ''' <summary>
        ''' Reads only the key columns, the rate VSATZ and the change stamps; order fields such as
        ''' the name stay empty.
        ''' </summary>
        Private Sub CollectDataProjRessource(dr As DataRow)
            Dim strWert As String

            _id = Check.IsVar(dr("AUFTRAG"))
            _bereich = Check.IsVar(dr("BEREICH"))
            _ressourceID = Check.IsVar(dr("RESSOURCE"))

            strWert = Check.IsVar(dr("VSATZ"))
            If Check.IsNumeric(strWert) Then _ressourceStdSatz = CDbl(strWert)

            _mutiertAm = Check.IsVar(dr("MDATUM"))
            _mutiertDurch = Check.IsVar(dr("BENUTZER"))
        End Sub

        ''' <summary>
        ''' Returns a message when a Stamm row with this ID, area and TYP 'Z' already exists, and an
        ''' empty string when the ID is free. An empty ID or area is reported before any query.
        ''' </summary>
        Public Function IsAdded(connectString As String) As String
            Dim tmpFields As String()
            Dim tmpValues As String()

            If _id.Length = 0 Then Return "ID nicht definiert"
            If _bereich.Length = 0 Then Return "BEREICH nicht definiert"

            ReDim tmpFields(2)
            ReDim tmpValues(2)

            tmpFields(0) = "ID"
            tmpFields(1) = "BEREICH"
            tmpFields(2) = "TYP"

            tmpValues(0) = _id
            tmpValues(1) = _bereich
            tmpValues(2) = _typ

            If gecko.lib.Data.Db.RecIsAdded("Stamm", tmpFields, tmpValues, connectString, Nothing) Then Return "Datensatz " & _id & " besteht bereits."
            Return ""
        End Function

        ''' <summary>
        ''' Writes the order to Stamm. It first normalizes its own fields, so the item changes even
        ''' if the write fails, then edits the row found under ID, TYP 'Z' and BEREICH or adds one
        ''' when none exists. Returns the database message, empty on success.
        ''' </summary>
        Public Function Save(BenutzerID As String, connectString As String) As String
            Dim strMsg As String
            Dim arrBK As String()
            Dim arrBV As String()
            Dim arrF As String()
            Dim arrW As String()

            If _id.Length = 0 Then
                Return "ID Auftrag nicht definiert."
            End If

            If _bereich.Length = 0 Then
                Return "ID Bereich nicht definiert."
            End If

            ' An order without a name is saved with its ID as its name.
            If _bez.Length = 0 Then _bez = _id
            ' KORE and KONTO are kept as a pair: an empty account clears the type, an empty type
            ' clears the account, and a type other than "s" or "S" becomes "T". Example: type "x"
            ' with account 4000 is saved as T and 4000; type "s" is saved as S by the ToUpper
            ' below.
            If _koreKonto.Length = 0 Then
                _koreTyp = ""
            ElseIf _koreTyp.Length = 0 Then
                _koreKonto = ""
            ElseIf _koreTyp.ToUpper <> "S" Then
                _koreTyp = "T"
            End If
            ' Only the first character is kept for VCODE, e.g. "Intern" would be stored as "I".
            If _gruppe.Length > 1 Then _gruppe = _gruppe.Substring(0, 1)
            ' Without a status, an order with no end date counts as in progress (1) and one with
            ' an end date as completed (2).
            If _status.Length = 0 Then
                If _ende.Length = 0 Then
                    _status = "1"
                Else
                    _status = "2"
                End If
            End If

            ' Key arrays used to find the existing row; their elements must stay aligned.
            ReDim arrBK(2)
            ReDim arrBV(2)

            arrBK(0) = "ID"
            arrBK(1) = "TYP"
            arrBK(2) = "BEREICH"

            arrBV(0) = _id
            arrBV(1) = "Z"
            arrBV(2) = _bereich

            ' Field and value arrays are parallel with 17 entries (bounds 0 to 16); adding a
            ' column means raising both bounds and filling both at the same index.
            ReDim arrF(16)
            ReDim arrW(16)

            arrF(0) = "TYP"
            arrF(1) = "ID"
            arrF(2) = "BEZ"
            arrF(3) = "GULTIGVON"
            arrF(4) = "GULTIGBIS"
            arrF(5) = "BUDGET"
            arrF(6) = "FIBUKTO"
            arrF(7) = "GRUPPE1"
            arrF(8) = "GRUPPE2"
            arrF(9) = "STATUS"
            arrF(10) = "KORE"
            arrF(11) = "KONTO"
            arrF(12) = "VCODE"
            arrF(13) = "BEREICH"
            arrF(14) = "NOTIZ"
            arrF(15) = "GRUPPE4"
            arrF(16) = "GRUPPE5"

            arrW(0) = "Z"
            arrW(1) = _id
            arrW(2) = _bez
            arrW(3) = _beginn
            arrW(4) = _ende
            ' Double.ToString follows the current culture, e.g. 1234.5 is written as "1234.5" or
            ' "1234,5".
            arrW(5) = _budget.ToString
            arrW(6) = _fibukonto
            arrW(7) = _debitor
            arrW(8) = _projektLeitung
            arrW(9) = _status
            arrW(10) = _koreTyp.ToUpper
            arrW(11) = _koreKonto
            arrW(12) = _gruppe
            arrW(13) = _bereich
            arrW(14) = _notiz
            arrW(15) = _sachbearbeiter
            arrW(16) = _projektVerantwortung

            ' The key decides between RecEdit and RecAdd, and BenutzerID is passed to both.
            If gecko.lib.Data.Db.RecIsAdded("Stamm", arrBK, arrBV, connectString, Nothing) Then
                strMsg = gecko.lib.Data.Db.RecEdit("Stamm", arrF, arrW, arrBK, arrBV, BenutzerID, connectString, False)
            Else
                strMsg = gecko.lib.Data.Db.RecAdd("Stamm", arrF, arrW, BenutzerID, connectString, False)
            End If

            Return strMsg
        End Function

        ''' <summary>
        ''' Writes a resource assignment to ProjRessource, keyed by order, area and resource, with
        ''' the rate stored as VSATZ; it edits an existing row or adds a new one. Returns a
        ''' validation or database message, empty on success.
        ''' </summary>
        Public Function SaveRessource(vBenutzerID As String, connectString As String) As String
            Dim strMsg As String
            Dim arrBK As String()
            Dim arrBV As String()
            Dim arrF As String()
            Dim arrW As String()

            If _id.Length = 0 Then
                Return "ID Auftrag nicht definiert."
            End If

            If _bereich.Length = 0 Then
                Return "ID Bereich nicht definiert."
            End If

            If _ressourceID.Length = 0 Then
                Return "ID Ressource nicht definiert."
            End If

            ReDim arrBK(2)
            ReDim arrBV(2)

            arrBK(0) = "AUFTRAG"
            arrBK(1) = "BEREICH"
            arrBK(2) = "RESSOURCE"

            arrBV(0) = _id
            arrBV(1) = _bereich
            arrBV(2) = _ressourceID

            ReDim arrF(3)
            ReDim arrW(3)

            arrF(0) = "AUFTRAG"
            arrF(1) = "BEREICH"
            arrF(2) = "RESSOURCE"
            arrF(3) = "VSATZ"

            arrW(0) = _id
            arrW(1) = _bereich
            arrW(2) = _ressourceID
            ' The rate is written as plain number text of the current culture, not as the
            ' formatted ProjRessourceStdSatz text.
            arrW(3) = _ressourceStdSatz.ToString

            If gecko.lib.Data.Db.RecIsAdded("ProjRessource", arrBK, arrBV, connectString, Nothing) Then
                strMsg = gecko.lib.Data.Db.RecEdit("ProjRessource", arrF, arrW, arrBK, arrBV, vBenutzerID, connectString, False)
            Else
                strMsg = gecko.lib.Data.Db.RecAdd("ProjRessource", arrF, arrW, vBenutzerID, connectString, False)
            End If

            Return strMsg
        End Function
    End Class
End Class
End Namespace
