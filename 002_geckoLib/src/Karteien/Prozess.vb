Option Strict Off
Option Explicit On 

Imports Microsoft.VisualBasic
Imports System.Data
Imports gecko.lib.Data
Imports gecko.lib.Runtime

Namespace Karteien
    ''' <summary>
    ''' Reads, checks, saves, deletes and renames records of the Prozess table through the
    ''' gecko.lib.Data.Db helpers, doubling every single quote in an ID before it goes into SQL
    ''' text. Items.Read loads joined rows into Item objects held in an ItemsCollection, and GetItem
    ''' applies a one-ID filter on top of it. Delete and Rename first look at the referencing tables
    ''' KPunkt, Meldung and Pendenz, skipping any table that does not exist. Both report their
    ''' outcome as a two-string array rather than by exceptions. Item.Save chooses insert or update
    ''' by checking for the ID, then may attach a file blob.
    ''' </summary>
    Public Class Prozess
        ''' <summary>
        ''' Builds a WHERE clause on the qualified column Prozess.ID so it stays unambiguous inside
        ''' the join that Items.Read issues. A quote in the ID is doubled, so O'Neil becomes
        ''' 'O''Neil'. Returns the first loaded Item, or Nothing when no row matches.
        ''' </summary>
        Public Shared Function GetItem(ByVal prozessID As String, ByVal connectString As String) As Item
            Dim strWhere As String = "Prozess.ID='" & Replace(prozessID, "'", "''") & "'"
            Dim objItems As Items = New Items
            objItems.Read(strWhere, "", connectString)

            ' Count is used as a Boolean under Option Strict Off, so any nonzero count counts as
            ' true.
            If Not objItems Is Nothing AndAlso objItems.List.Count Then
                Return objItems.List.Item(0)
            Else
                Return Nothing
            End If
        End Function
        ''' <summary>
        ''' True when at least one Prozess row with this ID has an LC value other than 'J'. Rows
        ''' marked 'J' count as absent here, while GetValue and Items.Read do not apply this filter.
        ''' </summary>
        Public Shared ReadOnly Property IsExisting(ByVal prozessID As String, ByVal connectString As String) As Boolean
            Get
                Dim blnIsExisting As Boolean = False
                Dim strSql As String = "Select LC From Prozess"
                strSql &= " Where ID='" & Replace(prozessID, "'", "''") & "'"
                strSql &= " And LC<>'J'"

                Dim arrList As ArrayList = gecko.lib.Data.Db.LoadDataArray(strSql, connectString)
                If Not arrList Is Nothing AndAlso arrList.Count Then blnIsExisting = True

                Return blnIsExisting
            End Get
        End Property
        Public Shared ReadOnly Property Bezeichnung(ByVal prozessID As String, ByVal connectString As String) As String
            Get
                Dim strValue As String = GetValue("BEZ", prozessID, connectString)
                Return strValue
            End Get
        End Property
        ''' <summary>
        ''' Returns the one column named by strColumnBEZ for a single ID, passed through
        ''' Check.IsVar. Yields an empty string when no row or more than one row comes back, so a
        ''' duplicated ID reads the same as a missing one.
        ''' </summary>
        Private Shared Function GetValue(ByVal strColumnBEZ As String, ByVal prozessID As String, ByVal connectString As String) As String
            Dim strValue As String = ""

            ' The column name goes into the SQL unquoted, so it must be a real column name such as
            ' the DefTbl constants.
            Dim strSql As String = "Select " & strColumnBEZ & " From Prozess"
            strSql &= " Where ID='" & Replace(prozessID, "'", "''") & "'"

            Dim arrList As ArrayList = gecko.lib.Data.Db.LoadDataArray(strSql, connectString)
            If Not arrList Is Nothing AndAlso arrList.Count = 1 Then
                strValue = Check.IsVar(arrList.Item(0))
            End If

            Return strValue
        End Function

        ''' <summary>
        ''' Returns two strings: element 0 is the user message and element 1 the database message
        ''' from RecDel. Both are empty on success. An empty ID or any live reference stops the
        ''' method before anything is deleted.
        ''' </summary>
        Public Shared Function Delete(ByVal prozessID As String, ByVal connectString As String) As String()
            Dim arrTmp() As String = {"", ""}
            If prozessID.Length = 0 Then
                arrTmp(0) = "ID Prozess nicht definiert."
                Return arrTmp
            End If

            ' The reference check runs first so that a process still used by KPunkt, Meldung or
            ' Pendenz is never removed.
            If HasReferenzItems(prozessID, connectString) Then
                arrTmp(0) = "Bei Prozess " & prozessID & " sind Referenzen vorhanden. Satz kann nicht entfernt werden."
                Return arrTmp
            End If

            Dim strMsg As String
            Dim arrID() As String = {"ID"}
            Dim arrValue() As String = {prozessID}
            strMsg = gecko.lib.Data.Db.RecDel("Prozess", arrID, arrValue, connectString)
            If strMsg.Length Then
                arrTmp(0) = "Prozess konnte in der Datenbank nicht gelöscht werden."
                arrTmp(1) = strMsg
            End If

            Return arrTmp
        End Function
        ''' <summary>
        ''' Looks in KPunkt, Meldung and Pendenz for rows that point to the process and whose LC is
        ''' not 'J', returning True at the first table with a hit. KPunkt keeps the link in
        ''' PROZESS_ID and the other two in PROZESS, hence the branch. Tables missing from the
        ''' database are skipped, so an empty or partial schema yields False.
        ''' </summary>
        Private Shared Function HasReferenzItems(ByVal prozessID As String, ByVal connectString As String) As Boolean
            Dim arrTables() As String = {"KPunkt", "Meldung", "Pendenz"}
            Dim strSql As String
            Dim arrList As ArrayList
            Dim intIndex As Integer

            For intIndex = 0 To arrTables.Length - 1
                If Db.TableExists(arrTables(intIndex), connectString) Then
                    strSql = "Select LC From " & arrTables(intIndex)
                    If arrTables(intIndex) = "KPunkt" Then
                        strSql &= " Where PROZESS_ID='" & Replace(prozessID, "'", "''") & "'"
                    Else
                        strSql &= " Where PROZESS='" & Replace(prozessID, "'", "''") & "'"
                    End If
                    strSql &= " And LC<>'J'"
                    arrList = gecko.lib.Data.Db.LoadDataArray(strSql, connectString)
                    If Not arrList Is Nothing AndAlso arrList.Count Then
                        Return True
                    End If
                End If
            Next intIndex

            Return False
        End Function
        ''' <summary>
        ''' Moves a process to a new ID and repoints its references, with the same two-string result
        ''' as Delete. An empty new ID returns two empty strings, which a caller sees the same as
        ''' success. An empty old ID returns a message in element 0.
        ''' </summary>
        Public Shared Function Rename(ByVal newValueProzessID As String, ByVal oldValueProzessID As String, _
                                     ByVal connectString As String) As String()
            Dim strMsg As String
            Dim arrID() As String
            Dim arrValue() As String
            Dim strSql As String
            Dim arrTables() As String
            Dim intIndex As Integer

            Dim arrTmp() As String = {"", ""}
            If oldValueProzessID.Length = 0 Then
                arrTmp(0) = "ID Prozess nicht definiert."
                Return arrTmp
            End If

            If newValueProzessID.Length = 0 Then
                Return arrTmp
            End If

            ReDim arrID(0)
            ReDim arrValue(0)
            arrID(0) = "ID"
            arrValue(0) = newValueProzessID
            ' Refuses to rename onto an ID that already exists in Prozess, so two records are
            ' never merged into one.
            If gecko.lib.Data.Db.RecIsAdded("Prozess", arrID, arrValue, connectString) Then
                strMsg = "Datensatz '" & newValueProzessID & "' besteht bereits."
                strMsg &= " Satz kann nicht auf einen bereits bestehenden Datensatz umgeteilt werden."
                arrTmp(0) = strMsg
                Return arrTmp
            End If

            ' The referencing tables are updated before the Prozess row itself. Each update stops
            ' the method at its first error, returning the table name in element 0 and the
            ' database text in element 1.
            ReDim arrTables(1)
            arrTables(0) = "Meldung"
            arrTables(1) = "Pendenz"
            For intIndex = 0 To arrTables.Length - 1
                If gecko.lib.Data.Db.TableExists(arrTables(intIndex), connectString) Then
                    strSql = "Update " & arrTables(intIndex)
                    strSql &= " Set PROZESS='" & Replace(newValueProzessID, "'", "''") & "'"
                    strSql &= " Where PROZESS='" & Replace(oldValueProzessID, "'", "''") & "'"
                    strMsg = gecko.lib.Data.Db.DbsExecuteNoneQuery(strSql, connectString)
                    If strMsg.Length Then
                        arrTmp(0) = "Rename: PROZESS konnte in der Tabelle " & arrTables(intIndex) & " nicht aktualisiert werden."
                        arrTmp(1) = strMsg
                        Return arrTmp
                    End If
                End If
            Next intIndex

            ' KPunkt is handled outside the loop because its link column is PROZESS_ID rather than
            ' PROZESS.
            If gecko.lib.Data.Db.TableExists("KPunkt", connectString) Then
                strSql = "UPDATE KPunkt"
                strSql &= " Set PROZESS_ID='" & Replace(newValueProzessID, "'", "''") & "'"
                strSql &= " Where PROZESS_ID='" & Replace(oldValueProzessID, "'", "''") & "'"
                strMsg = gecko.lib.Data.Db.DbsExecuteNoneQuery(strSql, connectString)
                If strMsg.Length Then
                    arrTmp(0) = "Rename: PROZESS_ID konnte in der Tabelle KPunkt nicht aktualisiert werden."
                    arrTmp(1) = strMsg
                    Return arrTmp
                End If
            End If

            ' The Prozess key is changed last, after all references already point at the new ID.
            strSql = "Update Prozess"
            strSql &= " Set ID='" & Replace(newValueProzessID, "'", "''") & "'"
            strSql &= " Where ID='" & Replace(oldValueProzessID, "'", "''") & "'"
            strMsg = gecko.lib.Data.Db.DbsExecuteNoneQuery(strSql, connectString)
            If strMsg.Length Then
                arrTmp(0) = "Rename: ID konnte in der Tabelle Prozess nicht aktualisiert werden."
                arrTmp(1) = strMsg
            End If

            Return arrTmp
        End Function

        ''' <summary>
        ''' Names of the Prozess table's columns, matching the names CollectData reads and Save
        ''' writes. The private Dummy field exists because a VB Structure must declare at least one
        ''' instance member; only the constants are meant for use.
        ''' </summary>
        Public Structure DefTbl
            Private Dummy As String

            Public Const ID As String = "ID"
            Public Const BEZ As String = "BEZ"
            Public Const AUSGABE As String = "AUSGABE"
            Public Const ABLAUF As String = "ABLAUF"
            Public Const VERANTWORTLICH As String = "VERANTW"
            Public Const DLZ As String = "DLZ"

            Public Const PROZESS_IN As String = "PROZESS_IN"
            Public Const PROZESS_DO As String = "PROZESS_DO"
            Public Const PROZESS_OUT As String = "PROZESS_OUT"

            Public Const NOTIZ As String = "NOTIZ"
            Public Const AREAID As String = "AREAID"

            Public Const BENUTZER As String = "BENUTZER"
            Public Const MDATUM As String = "MDATUM"
        End Structure

        ''' <summary>
        ''' One Prozess row held in memory. Properties with setters are the editable values that
        ''' Save writes. WebFileName, MutiertAm and MutiertDurch have no setter and are filled only
        ''' from a DataRow.
        ''' </summary>
        Public Class Item
            Private _id As String = ""
            Private _bezeichnung As String = ""
            Private _ausgabe As String = ""
            Private _ablauf As String = ""
            Private _verantwortlich As String = ""
            ''' <summary>
            ''' Defaults to 0 and stays 0 when the DLZ column holds nothing numeric.
            ''' </summary>
            Private _durchlaufZeit As Integer = 0
            Private _prozessInput As String = ""
            Private _prozessInhalt As String = ""
            Private _prozessOutput As String = ""
            Private _notizen As String = ""

            Private _mutiertAm As String = ""
            Private _mutiertDurch As String = ""

            ''' <summary>
            ''' The file-name part of the URL from a joined Portal_Handbuch row; empty when the
            ''' process has no such row.
            ''' </summary>
            Private _webFileName As String = ""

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
                    Return _bezeichnung
                End Get
                Set(ByVal value As String)
                    _bezeichnung = value
                End Set
            End Property
            Public Property Ausgabe() As String
                Get
                    Return _ausgabe
                End Get
                Set(ByVal value As String)
                    _ausgabe = value
                End Set
            End Property
            Public Property Ablauf() As String
                Get
                    Return _ablauf
                End Get
                Set(ByVal value As String)
                    _ablauf = value
                End Set
            End Property
            Public Property Verantwortlich() As String
                Get
                    Return _verantwortlich
                End Get
                Set(ByVal value As String)
                    _verantwortlich = value
                End Set
            End Property
            Public Property Durchlaufzeit() As Integer
                Get
                    Return _durchlaufZeit
                End Get
                Set(ByVal value As Integer)
                    _durchlaufZeit = value
                End Set
            End Property
            Public Property ProzessInput() As String
                Get
                    Return _prozessInput
                End Get
                Set(ByVal value As String)
                    _prozessInput = value
                End Set
            End Property
            Public Property ProzessInhalt() As String
                Get
                    Return _prozessInhalt
                End Get
                Set(ByVal value As String)
                    _prozessInhalt = value
                End Set
            End Property
            Public Property ProzessOutput() As String
                Get
                    Return _prozessOutput
                End Get
                Set(ByVal value As String)
                    _prozessOutput = value
                End Set
            End Property
            Public Property Notizen() As String
                Get
                    Return _notizen
                End Get
                Set(ByVal value As String)
                    _notizen = value
                End Set
            End Property
            Public ReadOnly Property WebFileName() As String
                Get
                    Return _webFileName
                End Get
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

            Public Sub New()
            End Sub
            ''' <summary>
            ''' Friend, so that rows come only from Items.Read inside this library. Besides the
            ''' Prozess columns, the DataRow must carry the wUrl alias that this query adds.
            ''' </summary>
            Friend Sub New(ByVal dr As System.Data.DataRow)
                CollectData(dr)
            End Sub
            Private Sub CollectData(ByVal dr As System.Data.DataRow)
                _id = Check.IsVar(dr.Item("ID"))
                _bezeichnung = Check.IsVar(dr.Item("BEZ"))
                _ausgabe = Check.IsVar(dr.Item("AUSGABE"))
                _ablauf = Check.IsVar(dr.Item("ABLAUF"))

                _prozessInput = Check.IsVar(dr.Item("PROZESS_IN"))
                _prozessInhalt = Check.IsVar(dr.Item("PROZESS_DO"))
                _prozessOutput = Check.IsVar(dr.Item("PROZESS_OUT"))

                _verantwortlich = Check.IsVar(dr.Item("VERANTW"))
                _notizen = Check.IsVar(dr.Item("NOTIZ"))

                _durchlaufZeit = 0
                Dim strDLZ As String = Check.IsVar(dr.Item("DLZ"))
                ' Guarded by Check.IsNumeric so CInt runs only on numeric text; anything else
                ' leaves the duration at 0.
                If Check.IsNumeric(strDLZ) Then _durchlaufZeit = CInt(strDLZ)

                _mutiertAm = Check.IsVar(dr.Item("MDATUM"))
                _mutiertDurch = Check.IsVar(dr.Item("BENUTZER"))

                ' wUrl is the alias of Portal_Handbuch.URL from the LEFT JOIN in Items.Read. Only
                ' a non-empty URL is passed to Extrakt.FileName.
                _webFileName = Check.IsVar(dr.Item("wUrl"))
                If _webFileName.Length Then
                    _webFileName = Extrakt.FileName(_webFileName, False)
                End If
            End Sub

            ''' <summary>
            ''' Writes the item to Prozess and returns an empty string on success or the first error
            ''' message. An ID of "", "-" or "--" is rejected before any database work. Save also
            ''' changes the item itself: an empty Bezeichnung takes the ID, and an empty Ausgabe
            ''' takes today's date in dd.MM.yyyy form.
            ''' </summary>
            Public Function Save(ByVal fileName As String, ByVal benutzerID As String, _
                                 ByVal areaID As String, ByVal connectString As String) As String
                If _id.Length = 0 Or _id = "-" Or _id = "--" Then Return "ID nicht definiert"

                If _bezeichnung.Length = 0 Then _bezeichnung = _id
                If _ausgabe.Length = 0 Then _ausgabe = Date.Today.ToString("dd.MM.yyyy")

                Dim arrID() As String = {"ID"}
                Dim arrValue() As String = {_id}
                Dim strMsg As String = ""
                Dim arrFields() As String
                Dim arrValues() As String
                ' ReDim (10) gives eleven slots, indices 0 to 10, one per field below, so a new
                ' field needs the bound raised too. MDATUM and BENUTZER are not in the list;
                ' benutzerID is passed to RecEdit or RecAdd separately.
                ReDim arrFields(10)
                ReDim arrValues(10)
                arrFields(0) = "ID" : arrValues(0) = _id
                arrFields(1) = "BEZ" : arrValues(1) = _bezeichnung
                arrFields(2) = "AUSGABE" : arrValues(2) = _ausgabe
                arrFields(3) = "ABLAUF" : arrValues(3) = _ablauf
                arrFields(4) = "VERANTW" : arrValues(4) = _verantwortlich

                arrFields(5) = "PROZESS_IN" : arrValues(5) = _prozessInput
                arrFields(6) = "PROZESS_DO" : arrValues(6) = _prozessInhalt
                arrFields(7) = "PROZESS_OUT" : arrValues(7) = _prozessOutput

                arrFields(8) = "NOTIZ" : arrValues(8) = _notizen
                arrFields(9) = "DLZ" : arrValues(9) = _durchlaufZeit.ToString
                arrFields(10) = "AREAID" : arrValues(10) = areaID

                strMsg = ""
                ' An existing ID is updated in place and any other ID is inserted, so Save serves
                ' both new and loaded items.
                If gecko.lib.Data.Db.RecIsAdded("Prozess", arrID, arrValue, connectString) Then
                    strMsg = gecko.lib.Data.Db.RecEdit("Prozess", arrFields, arrValues, arrID, arrValue, _
                                                       benutzerID, connectString)
                Else
                    strMsg = gecko.lib.Data.Db.RecAdd("Prozess", arrFields, arrValues, _
                                                      benutzerID, connectString)
                End If

                If strMsg.Length Then Return strMsg
                ' The blob is stored only after the row write succeeded, and only when a file name
                ' is given.
                If fileName.Length Then
                    strMsg = gecko.lib.Data.Db.InsertBlob_Objekt("Prozess", _id, fileName, connectString)
                    If strMsg.Length Then Return strMsg
                End If

                Return strMsg
            End Function
        End Class
        ''' <summary>
        ''' Loads Prozess rows into Item objects through Read and exposes them through List.
        ''' </summary>
        Public Class Items
            Private _items As ItemsCollection
            Public Property List() As ItemsCollection
                Get
                    Return _items
                End Get
                Set(ByVal value As ItemsCollection)
                    _items = value
                End Set
            End Property
            Public Sub New()
                _items = New ItemsCollection
            End Sub
            ''' <summary>
            ''' Builds a SELECT of all Prozess columns plus Portal_Handbuch.URL as wUrl. The LEFT
            ''' JOIN keeps processes without a handbook entry, whose wUrl is then null.
            ''' filterExpression is appended as given, so callers must quote values themselves, as
            ''' GetItem does. Rows are appended to the existing List, so a second Read adds to the
            ''' first result.
            ''' </summary>
            Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)
                ' An empty sort falls back to Prozess.ID, qualified because both joined tables
                ' have an ID column.
                If sortExpression.Length = 0 Then sortExpression = "Prozess.ID"

                Dim dt As DataTable
                Dim sql As String = "SELECT Prozess.*"
                sql &= ", Portal_Handbuch.URL As wUrl"
                sql &= " FROM Prozess"
                sql &= " LEFT JOIN Portal_Handbuch On (Prozess.ID=Portal_Handbuch.ID)"
                If filterExpression.Length Then sql &= " WHERE " & filterExpression
                sql &= " Order By " & sortExpression
                ' When GetDataTable returns Nothing, the list stays as it was and no error is
                ' raised.
                dt = gecko.lib.Data.Db.GetDataTable(sql, connectString, Db.ConnectionType.Missing)
                If Not dt Is Nothing Then
                    Dim dr As DataRow
                    Dim mItem As Item
                    For Each dr In dt.Rows
                        mItem = New Item(dr)
                        List.Add(mItem)
                    Next dr
                End If
            End Sub
        End Class

        ''' <summary>
        ''' Typed list over CollectionBase. The indexer casts stored objects back to Item, and Add
        ''' is Friend so only this library fills the list.
        ''' </summary>
        Public Class ItemsCollection
            Inherits CollectionBase
            Default Public Property Item(ByVal index As Integer) As Item
                Get
                    Return CType(List.Item(index), Item)
                End Get
                Set(ByVal value As Item)
                    List.Item(index) = value
                End Set
            End Property
            Friend Function Add(ByVal value As Item) As Integer
                Return (List.Add(value))
            End Function
        End Class
    End Class
End Namespace
