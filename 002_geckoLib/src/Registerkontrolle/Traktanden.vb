' Reads and writes agenda lists: header rows in TraktandenKopf and their positions in
' TraktandenPos, each position pointing at a case row in Pendenz or PenKopf. Liste handles the
' headers, Item holds and saves one position, and Items loads positions into an ItemsCollection.
' To load, Items builds a SELECT with GetSqlSelect and passes each result row to the Item
' constructor, which maps columns to properties. That only works if the query supplies every
' column CollectData reads. Values placed into SQL text go through SqlValue, and view order is
' stored as a three-digit zero-padded string so that sorting it as text keeps numeric order.
Option Explicit On

Imports System.Data
Imports gecko.lib.Runtime.Check
Imports gecko.lib.Data.Db
Imports gecko.lib.Data
Imports gecko.lib.Verfahren
Imports gecko.lib.Verfahren.Basis
Imports gecko.lib.Runtime
Imports gecko.lib.Karteien

Namespace Registerkontrolle

    Public Class Traktanden

        ''' <summary>
        ''' Table name used by Item.Save and Liste.Delete; the other statements in this class write
        ''' "TraktandenPos" literally, so a rename must change both.
        ''' </summary>
        Private Const cTableName As String = "TraktandenPos"

        ''' <summary>
        ''' Doubles each single quote so the value can sit between '...' in SQL text or in a
        ''' DataTable.Select filter, e.g. a'b becomes a''b. Nothing is returned unchanged.
        ''' </summary>
        Private Shared Function SqlValue(ByVal value As String) As String
            If value Is Nothing Then Return value
            Return value.Replace("'", "''")
        End Function

        ''' <summary>
        ''' Sets VIEWORDER of one position by its ID. The value is left-padded to three characters,
        ''' e.g. "7" becomes "007", the same format Item.Save writes. Without it, ReadAndSort's text
        ''' sort would put "10" before "7". Returns whatever DbsExecuteNoneQuery returns.
        ''' </summary>
        Public Shared Function UpdateViewOrder(ByVal itemID As String, ByVal pViewOrder As String, connectString As String) As String
            Dim returnValue As String
            Dim sqlStr As String = "UPDATE TraktandenPos"
            sqlStr = sqlStr & " SET VIEWORDER='" & SqlValue(pViewOrder.PadLeft(3, "0"c)) & "'"
            sqlStr = sqlStr & " WHERE ID='" & SqlValue(itemID) & "'"
            returnValue = Db.DbsExecuteNoneQuery(sqlStr, connectString)
            Return returnValue
        End Function

        ''' <summary>
        ''' Removes a single position row by ID and returns the text from DbsExecuteNoneQuery. It
        ''' does not touch the header in TraktandenKopf.
        ''' </summary>
        Public Shared Function Delete(ByVal itemID As String, connectString As String) As String
            Dim returnValue As String
            Dim sqlStr As String = "DELETE FROM TraktandenPos"
            sqlStr = sqlStr & " Where ID='" & SqlValue(itemID) & "'"
            returnValue = DbsExecuteNoneQuery(sqlStr, connectString)
            Return returnValue

        End Function

        ''' <summary>
        ''' Column names of TraktandenPos. A VB Structure must declare at least one instance member,
        ''' and constants do not count, so Dummy is there only to make the structure compile.
        ''' </summary>
        Public Structure DefTbl
            Private Dummy As String
            Public Const ID As String = "ID"
            Public Const MODUL As String = "MODUL"
            Public Const TLISTE_ID As String = "TLISTE_ID"
            Public Const FALLID As String = "FALLID"
            Public Const ZNR As String = "ZNR"
            Public Const BEREICH As String = "BEREICH"
            Public Const VIEWORDER As String = "VIEWORDER"
            Public Const ANTRAG As String = "ANTRAG"
            Public Const THEMA As String = "THEMA"
            Public Const FESTSTELLUNG As String = "FESTSTELLUNG"
            Public Const AREAID As String = "AREAID"
            Public Const BENUTZER As String = "BENUTZER"
            Public Const MDATUM As String = "MDATUM"
        End Structure

        ''' <summary>
        ''' Operations on agenda list headers in TraktandenKopf. Rows whose LC is 'J' are left out
        ''' of every read here.
        ''' </summary>
        Public Class Liste

            ''' <summary>
            ''' Column names of TraktandenKopf; Dummy exists only because a Structure needs an
            ''' instance member.
            ''' </summary>
            Public Structure DefTbl
                Private Dummy As String
                Public Const ID As String = "ID"
                Public Const MODUL As String = "MODUL"
                Public Const BEREICH As String = "BEREICH"
                Public Const BEZ As String = "BEZ"
                Public Const DATUM As String = "DATUM"
                Public Const DATSORT As String = "DATSORT"
                Public Const STATUS As String = "STATUS"
                Public Const AREAID As String = "AREAID"
                Public Const BENUTZER As String = "BENUTZER"
                Public Const MDATUM As String = "MDATUM"
            End Structure

            ''' <summary>
            ''' Counts headers whose LC is not 'J'. Under SQL rules rows with NULL LC fail the
            ''' &lt;&gt; test and are not counted either. The loop keeps the last row's TOTAL. The
            ''' result stays 0 if the query returns no table or TOTAL is not an integer.
            ''' </summary>
            Public Shared Function AnzahlEinträge(connectString As String) As Integer
                Dim total As Integer = 0

                Dim sqlStr As String
                sqlStr = "SELECT COUNT(LC) AS TOTAL FROM TraktandenKopf"
                sqlStr = sqlStr & " WHERE LC<>'J'"
                Dim dt As DataTable = GetDataTable(sqlStr, connectString, Db.ConnectionType.Missing)
                If dt IsNot Nothing Then
                    For Each dr As DataRow In dt.Rows
                        If IsInteger(dr("TOTAL")) Then
                            total = CInt(dr("TOTAL"))
                        End If
                    Next
                End If
                Return total
            End Function


            ''' <summary>
            ''' Returns the BEZ of the header with the given ID. The result is the first element of
            ''' the loaded array, passed through IsVar, or "" when nothing matches.
            ''' </summary>
            Public Shared ReadOnly Property Titel(pTraktandenlisteID As String, connectString As String) As String
                Get
                    Dim itemValue As String = ""
                    Dim sqlStr As String
                    sqlStr = "SELECT BEZ"
                    sqlStr = sqlStr & " FROM TraktandenKopf"
                    sqlStr = sqlStr & " WHERE ID='" & SqlValue(pTraktandenlisteID) & "'"
                    Dim itemList As ArrayList = LoadDataArray(sqlStr, connectString)
                    If itemList IsNot Nothing AndAlso itemList.Count <> 0 Then
                        itemValue = IsVar(itemList(0))
                    End If
                    Return itemValue
                End Get
            End Property

            ''' <summary>
            ''' Lists the active headers ordered by DATSORT, each as a myItems built from ID, BEZ
            ''' and an empty third argument. When the query yields no table, an empty list is
            ''' returned, not Nothing.
            ''' </summary>
            Public Shared Function GetItems(ByVal connectString As String) As ArrayList
                Dim retValue As New ArrayList
                Dim sqlStr As String = "SELECT ID, BEZ"
                sqlStr = sqlStr & " FROM TraktandenKopf"
                sqlStr = sqlStr & " WHERE LC<>'J'"
                sqlStr = sqlStr & " Order By DATSORT"
                Dim trackDT As DataTable
                trackDT = GetDataTable(sqlStr, connectString, Db.ConnectionType.Missing)
                ' An empty list lets callers bind or loop without a null check.
                If trackDT Is Nothing Then Return retValue
                For Each dr As DataRow In trackDT.Rows
                    retValue.Add(New myItems(IsVar(dr("ID")), IsVar(dr("BEZ")), ""))
                Next
                Return retValue
            End Function

            ''' <summary>
            ''' Inserts or updates one header and returns the result text of RecAdd or RecEdit. The
            ''' method returns early with a message when MODUL or BEZ is empty. An empty pItemID
            ''' gets a fresh ID from GetNewID, so that call always inserts.
            ''' </summary>
            Public Shared Function Add(ByVal pModulID As String, ByVal pBereichID As String, ByVal pItemID As String, ByVal pName As String, ByVal pDatum As String, ByVal pUserLogin As String, ByVal connectString As String) As String
                If pModulID.Length = 0 Then
                    Return "MODUL nicht definiert"
                End If
                If pName.Length = 0 Then
                    Return "BEZ nicht definiert"
                End If
                If pItemID.Length = 0 Then
                    pItemID = GetNewID()
                End If

                Dim resultText As String
                Dim selectFields() As String = {"ID"}
                Dim selectValues() As String = {pItemID}
                ' Seven slots, indexes 0 to 6, one for each name listed below; names and values
                ' must stay aligned by index.
                Dim fieldNames(6) As String
                Dim fieldValues(6) As String
                fieldNames(0) = "ID"
                fieldNames(1) = "MODUL"
                fieldNames(2) = "BEREICH"
                fieldNames(3) = "BEZ"
                fieldNames(4) = "DATUM"
                fieldNames(5) = "DATSORT"
                fieldNames(6) = "STATUS"

                fieldValues(0) = pItemID
                fieldValues(1) = pModulID
                fieldValues(2) = pBereichID
                fieldValues(3) = pName
                fieldValues(4) = pDatum
                ' DATSORT is derived from pDatum through ConvDatum. GetItems orders by this
                ' column, not by DATUM.
                fieldValues(5) = gFormat.ConvDatum(pDatum, True)
                ' STATUS is written as "0" on every call, so updating an existing header also
                ' resets its status.
                fieldValues(6) = "0"

                resultText = ""
                ' When RecIsAdded reports the ID as present, the row is edited with the same field
                ' list; otherwise it is added.
                If RecIsAdded("TraktandenKopf", selectFields, selectValues, connectString, Nothing) Then
                    resultText = RecEdit("TraktandenKopf", fieldNames, fieldValues, selectFields, selectValues, pUserLogin, connectString, False)
                Else
                    resultText = RecAdd("TraktandenKopf", fieldNames, fieldValues, pUserLogin, connectString, False)
                End If
                Return resultText
            End Function


            ''' <summary>
            ''' Deletes a header together with its positions. The returned array always has two
            ''' entries: [0] a user message and [1] the database error text. Both are empty on
            ''' success.
            ''' </summary>
            Public Shared Function Delete(ByVal itemID As String, connectString As String) As String()
                Dim resultText As String
                Dim fieldNames() As String
                Dim fieldValues() As String
                Dim resultValues(1) As String
                resultValues(0) = ""
                resultValues(1) = ""

                ' With an empty ID the method returns before any delete, so no WHERE clause is
                ' built on an empty value.
                If itemID.Length = 0 Then
                    resultValues(0) = "ID Traktandenliste nicht definiert."
                    Return resultValues
                End If
                ReDim fieldNames(0)
                ReDim fieldValues(0)
                fieldNames(0) = "TLISTE_ID"
                fieldValues(0) = itemID
                ' Positions go first, matched by TLISTE_ID. If that fails, the header is kept, so
                ' no positions are left pointing at a missing header.
                resultText = RecDel(cTableName, fieldNames, fieldValues, connectString)
                ' A non-zero length converts to True, meaning RecDel reported an error.
                If resultText.Length Then
                    resultValues(0) = "Traktanden konnten in der Datenbank nicht gelöscht werden."
                    resultValues(1) = resultText
                Else
                    ' The same one-element arrays are reused, now matching the header by its own
                    ' ID.
                    fieldNames(0) = "ID"
                    fieldValues(0) = itemID
                    resultText = RecDel("TraktandenKopf", fieldNames, fieldValues, connectString)
                    If resultText.Length Then
                        resultValues(0) = "Traktandenliste konnte in der Datenbank nicht gelöscht werden."
                        resultValues(1) = resultText
                    End If
                End If
                Return resultValues
            End Function

        End Class

        ''' <summary>
        ''' One agenda position: the stored TraktandenPos fields plus read-only display data taken
        ''' from the joined case row.
        ''' </summary>
        Public Class Item

            Public Sub New()
            End Sub

            ''' <summary>
            ''' The row must come from GetSqlSelect or the merged table of ReadAndSort. CollectData
            ''' reads columns by name and needs all of them present.
            ''' </summary>
            Public Sub New(dr As DataRow, pModulID As String, pInsertKontakt As Boolean, params As Mandant.CurrentParameter, connectString As String)
                CollectData(dr, pModulID, pInsertKontakt, params, connectString)
            End Sub

            Private Sub CollectData(ByVal dr As DataRow, ByVal pModulID As String, pInsertKontakt As Boolean, params As Mandant.CurrentParameter, ByVal connectString As String)
                ID = IsVar(dr("ID"))
                _modulID = IsVar(dr("MODUL"))
                TraktandenListeID = IsVar(dr("TLISTE_ID"))
                Bereich = IsVar(dr("BEREICH"))
                FallID = IsVar(dr("FALLID"))
                FallZNR = IsVar(dr("ZNR"))
                _antrag = IsVar(dr("ANTRAG"))
                _thema = IsVar(dr("THEMA"))
                _festStellung = IsVar(dr("FESTSTELLUNG"))
                Dim strViewOrder As String = IsVar(dr("VIEWORDER"))
                If Check.IsNumeric(strViewOrder) Then
                    _viewOrder = CInt(strViewOrder)
                End If
                ' BEZ here is the case title from the joined table. GetSqlSelect selects it
                ' explicitly, alongside TraktandenPos.*.
                _fallName = IsVar(dr("BEZ"))
                _verantwortlich = IsVar(dr("Verantwortlich"))
                ' In ReadAndSort this column holds the joined table's LC value unless the
                ' milestone step has replaced it.
                _nextMilestones = IsVar(dr("NextMilestones"))
                ' Only BAKO rows carry BEZ2, OBJADR and ZONE1 to ZONE3; reading them for other
                ' modules would fail because the query does not select them.
                If pModulID = "BAKO" Then
                    _parzelle = IsVar(dr("PARZSTR1"))
                    _bauVorhaben = IsVar(dr("BEZ2"))
                    ' Line breaks in the building project text become spaces, so it shows on one
                    ' line.
                    _bauVorhaben = BauVorhaben.Replace(Environment.NewLine, " ")
                    _bauObjektAdresse = IsVar(dr("OBJADR"))
                    _bauZonen = IsVar(dr("ZONE1"))
                    ' Non-empty further zones are appended with " / ", e.g. ZONE1 "A", ZONE2 "",
                    ' ZONE3 "C" gives "A / C".
                    If IsVar(dr("ZONE2")).Length Then
                        _bauZonen = _bauZonen & " / " & IsVar(dr("ZONE2"))
                    End If
                    If IsVar(dr("ZONE3")).Length Then
                        _bauZonen = _bauZonen & " / " & IsVar(dr("ZONE3"))
                    End If
                Else
                    _parzelle = IsVar(dr("PARZSTR1"))
                End If
                ' The contact address is looked up only when asked for and parameters are given.
                ' The role letter is "S", or "H" for BAKO, and is passed on unexplained.
                If pInsertKontakt And Not (params Is Nothing) Then
                    Dim r As String = "S"
                    If pModulID = "BAKO" Then
                        r = "H"
                    End If
                    _subjekt = Adresse.GetDossierAdresse(pModulID, r, _fallID, _fallZNR, False, False, False, True, params, connectString)
                End If
            End Sub

            ''' <summary>
            ''' Validates, fills defaults and then inserts or updates the row in TraktandenPos by
            ''' ID. It returns a message for missing TLISTE_ID, BEREICH or FALLID, otherwise the
            ''' RecAdd or RecEdit text. It checks the _bereich field directly, so the "BG" default
            ''' of the Bereich getter counts only if that getter was read before.
            ''' </summary>
            Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
                If _traktandenListeID.Length = 0 Then Return "ID TRAKTANDENLISTE nicht definiert"
                If _bereich.Length = 0 Then Return "BEREICH nicht definiert"
                If _fallID.Length = 0 Then Return "FALLID nicht definiert"
                ' Without a module, BEREICH "BG" maps to BAKO and anything else to PEKO.
                ' Items.Read uses the same rule.
                If _modulID.Length = 0 Then
                    If _bereich = "BG" Then
                        _modulID = "BAKO"
                    Else
                        _modulID = "PEKO"
                    End If
                End If
                ' A new position gets its ID here, and _id keeps it, so a second Save on the same
                ' object updates instead of inserting again.
                If _id.Length = 0 Then
                    _id = GetNewID()
                End If
                ' ZNR is stored as two digits: empty becomes "00", "5" becomes "05". Values
                ' already longer stay as they are.
                If _fallZNR.Length = 0 Then
                    _fallZNR = "00"
                Else
                    _fallZNR = _fallZNR.PadLeft(2, "0"c)
                End If
                Dim resultText As String
                Dim selectFields() As String = {"ID"}
                Dim selectValues() As String = {_id}
                ' Ten slots, indexes 0 to 9, matched one to one with fieldValues.
                Dim fieldNames(9) As String
                Dim fieldValues(9) As String
                fieldNames(0) = "ID"
                fieldNames(1) = "MODUL"
                fieldNames(2) = "TLISTE_ID"
                fieldNames(3) = "BEREICH"
                fieldNames(4) = "FALLID"
                fieldNames(5) = "ZNR"
                fieldNames(6) = "VIEWORDER"
                fieldNames(7) = "ANTRAG"
                fieldNames(8) = "THEMA"
                fieldNames(9) = "FESTSTELLUNG"

                fieldValues(0) = _id
                fieldValues(1) = _modulID
                fieldValues(2) = _traktandenListeID
                fieldValues(3) = _bereich
                fieldValues(4) = _fallID
                fieldValues(5) = _fallZNR
                ' Three-digit padding, e.g. 12 becomes "012", as in UpdateViewOrder, so text
                ' sorting matches numeric order.
                fieldValues(6) = _viewOrder.ToString.PadLeft(3, "0"c)
                fieldValues(7) = _antrag
                fieldValues(8) = _thema
                fieldValues(9) = _festStellung

                resultText = ""
                If RecIsAdded(cTableName, selectFields, selectValues, connectString, Nothing) Then
                    resultText = RecEdit(cTableName, fieldNames, fieldValues, selectFields, selectValues, benutzerID, connectString, False)
                Else
                    resultText = RecAdd(cTableName, fieldNames, fieldValues, benutzerID, connectString, False)
                End If
                Return resultText
            End Function

            Public Property ID As String = ""
            ''' <summary>
            ''' Write-only: the module is set from outside or from the row, and read only inside
            ''' Save, CollectData and the Bereich getter.
            ''' </summary>
            Public WriteOnly Property ModulID As String
                Set
                    _modulID = Value
                End Set
            End Property

            Public Property TraktandenListeID As String = ""

            ''' <summary>
            ''' When empty, the getter fills in "BG" for BAKO positions and stores it in the field,
            ''' so the default sticks after the first read.
            ''' </summary>
            Public Property Bereich As String
                Get
                    If _bereich.Length = 0 Then
                        If _modulID = "BAKO" Then
                            _bereich = "BG"
                        End If
                    End If
                    Return _bereich
                End Get
                Set
                    _bereich = Value
                End Set
            End Property
            Public Property FallID As String = String.Empty
            Public Property FallZNR As String = String.Empty
            Public Property ViewOrder As Integer = 0

            Public Property Antrag As String = ""

            Public Property Thema As String = ""

            Public Property Feststellung As String = ""

            ''' <summary>
            ''' Backing fields for the values filled by CollectData. The Proj fields keep their
            ''' initial values, since nothing shown here assigns them.
            ''' </summary>
            Private _bereich As String = String.Empty
            Private _modulID As String = String.Empty
            Private _fallName As String = ""
            Private _verantwortlich As String = ""
            Private _nextMilestones As String = ""
            Private _subjekt As String = ""
            Private _parzelle As String = ""
            Private _bauVorhaben As String = ""
            Private _bauObjektAdresse As String = ""
            Private _bauZonen As String = ""
            Private _projBeschrieb As String = ""
            Private _projBudget As String = "0"
            Private _projPriorität As String = ""
            Private _projBeurteilung As String = ""

            Public ReadOnly Property FallName As String
                Get
                    Return _fallName
                End Get
            End Property
            Public ReadOnly Property Verantwortlich As String
                Get
                    Return _verantwortlich
                End Get
            End Property
            Public ReadOnly Property NextMilestones As String
                Get
                    Return _nextMilestones
                End Get
            End Property

            ''' <summary>
            ''' The dossier address from CollectData, or "" when contacts were not requested.
            ''' </summary>
            Public ReadOnly Property KontaktAdresse As String
                Get
                    Return _subjekt
                End Get
            End Property
            Public ReadOnly Property Parzelle As String
                Get
                    Return _parzelle
                End Get
            End Property
            Public ReadOnly Property BauVorhaben As String
                Get
                    Return _bauVorhaben
                End Get
            End Property
            Public ReadOnly Property BauObjektadresse As String
                Get
                    Return _bauObjektAdresse
                End Get
            End Property
            Public ReadOnly Property BauZonen As String
                Get
                    Return _bauZonen
                End Get
            End Property

            Public ReadOnly Property ProjBeschrieb As String
                Get
                    Return _projBeschrieb
                End Get
            End Property
            Public ReadOnly Property ProjBudget As String
                Get
                    Return _projBudget
                End Get
            End Property
            Public ReadOnly Property ProjPriorität As String
                Get
                    Return _projPriorität
                End Get
            End Property
            Public ReadOnly Property ProjBeurteilung As String
                Get
                    Return _projBeurteilung
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Loads positions into List. Read fetches one module's positions without sorting.
        ''' ReadAndSort merges both modules and orders by view order.
        ''' </summary>
        Public Class Items
            Public Property List As ItemsCollection

            Public Sub New()
                List = New ItemsCollection
            End Sub

            ''' <summary>
            ''' Loads positions of one module; BEREICH "BG" selects BAKO, otherwise PEKO. The second
            ''' argument filters on the position ID, not on a list ID. Contacts are never loaded
            ''' here, and rows keep database order.
            ''' </summary>
            Public Sub Read(bereichID As String, itemOfTraktandenliste As String, connectString As String)
                Dim modulID As String = "PEKO"
                If bereichID = "BG" Then
                    modulID = "BAKO"
                End If
                Dim sqlStr As String = GetSqlSelect("", itemOfTraktandenliste, modulID)
                Dim dt As DataTable
                dt = GetDataTable(sqlStr, connectString, Db.ConnectionType.Missing)
                If dt Is Nothing Then Return
                For Each dr As DataRow In dt.Rows
                    Dim x As New Item(dr, modulID, False, Nothing, connectString)
                    List.Add(x)
                Next
            End Sub

            ''' <summary>
            ''' Collects the positions of one list from both modules into one DataTable and
            ''' optionally fills in PEKO milestones. It then sorts by VIEWORDER and builds an Item
            ''' per row, each with its own MODUL so CollectData reads the matching columns.
            ''' </summary>
            Public Sub ReadAndSort(traktandenListeID As String, connectString As String, Optional pGetDetails As Boolean = False, Optional params As Mandant.CurrentParameter = Nothing)
                ' Parallel arrays: tables(i) is the module and alternativeTables(i) the case table
                ' GetSqlSelect joins for it, PEKO with Pendenz and BAKO with PenKopf.
                Dim tables() As String = {"PEKO", "BAKO"}
                Dim alternativeTables() As String = {"Pendenz", "PenKopf"}
                ' All columns are strings and form the union of both modules' SELECT lists. A
                ' column the query returns but this table lacks makes the copy below throw.
                Dim dtBase As New DataTable()
                With dtBase.Columns
                    .Add("ID", Type.GetType("System.String"))
                    .Add("TLISTE_ID", Type.GetType("System.String"))
                    .Add("MODUL", Type.GetType("System.String"))
                    .Add("BEREICH", Type.GetType("System.String"))
                    .Add("FALLID", Type.GetType("System.String"))
                    .Add("ZNR", Type.GetType("System.String"))
                    .Add("VIEWORDER", Type.GetType("System.String"))
                    .Add("ANTRAG", Type.GetType("System.String"))
                    .Add("THEMA", Type.GetType("System.String"))
                    .Add("FESTSTELLUNG", Type.GetType("System.String"))
                    .Add("AREAID", Type.GetType("System.String"))
                    .Add("BENUTZER", Type.GetType("System.String"))
                    .Add("MDATUM", Type.GetType("System.String"))
                    .Add("LC", Type.GetType("System.String"))
                    .Add("BEZ", Type.GetType("System.String"))
                    .Add("PARZSTR1", Type.GetType("System.String"))
                    .Add("Verantwortlich", Type.GetType("System.String"))
                    .Add("NextMilestones", Type.GetType("System.String"))
                    .Add("BEZ2", Type.GetType("System.String"))
                    .Add("OBJADR", Type.GetType("System.String"))
                    .Add("ZONE1", Type.GetType("System.String"))
                    .Add("ZONE2", Type.GetType("System.String"))
                    .Add("ZONE3", Type.GetType("System.String"))
                End With
                For i As Integer = 0 To tables.Length - 1
                    Dim tableName As String = alternativeTables(i)
                    ' A module whose case table does not exist in this database is skipped, so the
                    ' list still loads from the other one.
                    If TableExists(tableName, connectString, Nothing) Then
                        Dim sqlStr As String = GetSqlSelect(traktandenListeID, "", tables(i))
                        Dim dtTable As DataTable = GetDataTable(sqlStr, connectString, Db.ConnectionType.Missing)
                        If dtTable IsNot Nothing Then
                            For Each dr As DataRow In dtTable.Rows
                                Dim drNew As DataRow = dtBase.NewRow
                                ' Copies by column name from the source. Columns the source lacks,
                                ' such as the BAKO-only ones in PEKO rows, stay DBNull in the
                                ' merged row.
                                For Each dc As DataColumn In dtTable.Columns
                                    drNew(dc.ColumnName) = dr(dc.ColumnName)
                                Next
                                dtBase.Rows.Add(drNew)
                            Next
                        End If
                    End If
                Next
                ' Only PEKO has milestone data. The loop below runs over every merged row, BAKO
                ' rows included, matching milestones by FALLID and ZNR.
                If pGetDetails Then
                    For i As Integer = 0 To tables.Length - 1
                        If tables(i) = "PEKO" Then
                            Dim dt As DataTable = GetNextMilestones(False, tables(i), connectString, "")
                            If dt IsNot Nothing Then
                                For Each dr As DataRow In dtBase.Rows
                                    Dim itemFallID As String = IsVar(dr("FALLID"))
                                    Dim itemFallZNR As String = IsVar(dr("ZNR"))
                                    Dim sqlWhere As String = "FALLID='" & SqlValue(itemFallID) & "'"
                                    sqlWhere = sqlWhere & " AND ZNR='" & SqlValue(itemFallZNR) & "'"
                                    Dim drSelectedItems As DataRow() = dt.Select(sqlWhere)
                                    ' Builds "BEZ: DATUM" pairs joined by ", " and then drops the
                                    ' trailing ", ", e.g. two matches A/x and B/y give "A: x, B:
                                    ' y".
                                    Dim mstr As String = ""
                                    For Each drm As DataRow In drSelectedItems
                                        mstr = mstr & IsVar(drm("BEZ")) & ": "
                                        mstr = mstr & IsVar(drm("DATUM")) & ", "
                                    Next
                                    If mstr.Length Then
                                        mstr = mstr.Substring(0, mstr.Length - 2)
                                    End If
                                    ' Rows without matches get "", replacing the LC value the
                                    ' query put into this column.
                                    dr("NextMilestones") = mstr
                                Next
                            End If
                        End If
                    Next
                End If

                Dim dv As New DataView(dtBase)
                ' Text sort on the padded strings; positions with equal VIEWORDER keep no defined
                ' order between PEKO and BAKO.
                dv.Sort = "VIEWORDER"
                For i As Integer = 0 To dv.Count - 1
                    Dim modulID As String = IsVar(dv.Item(i).Row("MODUL"))
                    Dim x As New Item(dv.Item(i).Row, modulID, pGetDetails, params, connectString)
                    List.Add(x)
                Next
            End Sub

            ''' <summary>
            ''' Builds the SELECT for positions joined to their case rows and aliases columns to the
            ''' names CollectData reads. Positions with LC 'J' are excluded. Each filter is added
            ''' only when its argument is non-empty, so two empty arguments return every active
            ''' position. Any module other than BAKO is treated as PEKO for the table choice.
            ''' </summary>
            Private Function GetSqlSelect(pTraktandenlisteID As String, pItemID As String, modulID As String) As String
                Dim sqlStr As String
                Dim itemTable As String = "Pendenz"
                Dim itemField As String = "ID"
                If modulID = "BAKO" Then
                    itemTable = "PenKopf"
                End If
                ' The joined table's LC is selected as NextMilestones, so the column exists for
                ' CollectData even without the milestone step.
                sqlStr = "SELECT TraktandenPos.*, " & itemTable & ".BEZ, " & itemTable & ".LC As NextMilestones"
                If modulID = "BAKO" Then
                    sqlStr = sqlStr & ", " & itemTable & ".REGORT As Verantwortlich, "
                    sqlStr = sqlStr & itemTable & ".PARZSTR1, "
                    sqlStr = sqlStr & itemTable & ".BEZ2, " & itemTable & ".OBJADR, "
                    sqlStr = sqlStr & itemTable & ".ZONE1, " & itemTable & ".ZONE2, " & itemTable & ".ZONE3"
                Else
                    sqlStr = sqlStr & ", " & itemTable & ".REGORT As Verantwortlich, "
                    sqlStr = sqlStr & itemTable & ".PARZSTR1"
                End If
                sqlStr = sqlStr & " FROM TraktandenPos"
                sqlStr = sqlStr & " INNER JOIN " & itemTable
                ' Positions link to cases through FALLID plus ZNR. PEKO also needs a matching
                ' BEREICH, BAKO does not.
                sqlStr = sqlStr & " ON TraktandenPos.FALLID=" & itemTable & "." & itemField
                sqlStr = sqlStr & " AND TraktandenPos.ZNR=" & itemTable & ".ZNR"
                If modulID = "PEKO" Then
                    sqlStr = sqlStr & " AND TraktandenPos.BEREICH=" & itemTable & ".BEREICH"
                End If
                sqlStr = sqlStr & " WHERE TraktandenPos.LC<>'J'"
                If pTraktandenlisteID.Length Then
                    sqlStr = sqlStr & " AND TraktandenPos.TLISTE_ID='" & SqlValue(pTraktandenlisteID) & "'"
                End If
                If pItemID.Length Then
                    sqlStr = sqlStr & " AND TraktandenPos.ID='" & SqlValue(pItemID) & "'"
                End If
                Return sqlStr
            End Function

        End Class

        ''' <summary>
        ''' Typed wrapper over CollectionBase, so callers get Item back without casting.
        ''' </summary>
        Public Class ItemsCollection
            Inherits System.Collections.CollectionBase

            Default Public Property Item(ByVal index As Integer) As Item
                Get
                    Return CType(List.Item(index), Item)
                End Get
                Set(ByVal value As Item)
                    List.Item(index) = value
                End Set
            End Property
            ''' <summary>
            ''' Friend, so only this assembly adds entries; returns the index of the new element.
            ''' </summary>
            Friend Function Add(value As Item) As Integer
                Return (List.Add(value))
            End Function

        End Class

    End Class

End Namespace
