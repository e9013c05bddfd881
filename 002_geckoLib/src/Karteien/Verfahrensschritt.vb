#Region "Imports"

Imports gecko.runtime
Imports gecko.runtime.DataLayer
Imports gecko.lib.Registerkontrolle

#End Region

Namespace Karteien

    ''' <summary>
    ''' Works on the rows of the KPunkt table. DefTbl names the table's columns. Item holds one row
    ''' and saves it, and Items loads the rows of one module. The shared members read single column
    ''' values, build lookup tables, and delete, rename or merge steps, together with the rows in
    ''' other tables that point to them. Queries and updates run through DataLayer with the provider
    ''' in pt, and comparison values are put into the SQL text after SqlText has doubled their
    ''' quotes.
    ''' </summary>
    Public Class Verfahrensschritt

#Region "Consts"
        ''' <summary>
        ''' Has the same two-character form that Save and Rename pad FOLGE values to, where for
        ''' example "5" becomes "05".
        ''' </summary>
        Public Const FolgeNrFirst As String = "00"

#End Region

#Region "Members"

        '--- private class members ------------------------------------------------------
        Private Shared pt As ProviderType = ProviderType.SqlServer
        ''' <summary>
        ''' Used by UpdateRow, DeleteRow and GetSql. The other queries in this class spell "KPunkt"
        ''' out literally, so renaming the table means changing both places.
        ''' </summary>
        Private Const cTableName As String = "KPunkt"

#End Region

#Region "Classes"

        ''' <summary>
        ''' Column names of KPunkt as constants. They are passed to DataLayer.UpdateRow,
        ''' DataLayer.DeleteRow and GetValue, so each column name is spelled in one place.
        ''' </summary>
        Public Structure DefTbl
            ''' <summary>
            ''' A Visual Basic structure must declare at least one instance member. This field meets
            ''' that rule, because every other member here is a constant.
            ''' </summary>
            Private Dummy As String
#Region "consts"
            Public Const MODUL As String = "MODUL"
            Public Const BEREICH As String = "BEREICH"
            Public Const ID As String = "ID"
            Public Const BEZ As String = "BEZ"
            Public Const FOLGE As String = "FOLGE"
            Public Const VERANTW As String = "VERANTW"
            Public Const AUFGABE As String = "AUFGABE"
            Public Const KPUNKTVOR As String = "KPUNKTVOR"
            Public Const PROZESS_ID As String = "PROZESS_ID"
            Public Const KALENDER_ID As String = "KALENDER_ID"
            Public Const NOTIZ As String = "NOTIZ"
            Public Const DLZ As String = "DLZ"
            Public Const KPUNKT_ID_TOP As String = "KPUNKT_ID_TOP"
            Public Const ACODE As String = "ACODE"
            Public Const MSTEIN As String = "MSTEIN"
            Public Const VERTEILER As String = "VERTEILER"

            Public Const GULTIGVON As String = "GULTIGVON"
            Public Const GULTIGBIS As String = "GULTIGBIS"

            Public Const AREAID As String = "AREAID"
            Public Const BENUTZER As String = "BENUTZER"
            Public Const MDATUM As String = "MDATUM"
#End Region
        End Structure

        ''' <summary>
        ''' One KPunkt row in memory. It is filled either from a DataRow by Items.Read, or property
        ''' by property after New(modulID), and it is written back with Save. The two flag columns
        ''' are Booleans here and "J"/"N" text in the table.
        ''' </summary>
        Public Class Item

#Region "Members"
            ''' <summary>
            ''' The fields start as empty strings, so the Length checks in Save can run on an item
            ''' whose properties were never set. Only _mutiertAm and _mutiertDurch start as Nothing,
            ''' until CollectData fills them.
            ''' </summary>
            Private _modul As String = String.Empty
            Private _id As String = String.Empty
            Private _bez As String = String.Empty
            Private _gültigAb As String = ""
            Private _gültigBis As String = ""
            Private _bereich As String = ""
            Private _folge As String = ""
            Private _verantwortlich As String = ""
            Private _aufgabe As String = ""
            Private _kalenderID As String = ""
            Private _vorgängerID As String = ""
            Private _prozessID As String = ""
            Private _lastFolge As Boolean = False
            Private _meilenStein As Boolean = False
            Private _dauer As Integer = 0
            Private _umschreibung As String = ""
            Private _kpunktTopID As String = ""
            Private _mutiertAm As String
            Private _mutiertDurch As String

#End Region

#Region "Properties"

            ''' <summary>
            ''' Part of the row key that Save uses together with ModulID and BereichID; Save refuses
            ''' an empty value.
            ''' </summary>
            Property ID() As String
                Get
                    Return _id
                End Get
                Set(ByVal value As String)
                    _id = value
                End Set
            End Property

            Property Bezeichnung() As String
                Get
                    Return _bez
                End Get
                Set(ByVal value As String)
                    _bez = value
                End Set
            End Property

            Property GültigAb() As String
                Get
                    Return _gültigAb
                End Get
                Set(ByVal Value As String)
                    _gültigAb = Value
                End Set
            End Property
            Property GültigBis() As String
                Get
                    Return _gültigBis
                End Get
                Set(ByVal Value As String)
                    _gültigBis = Value
                End Set
            End Property

            ''' <summary>
            ''' Also set by the constructor; Save uses it as the first key column and stops when it
            ''' is empty.
            ''' </summary>
            Property ModulID() As String
                Get
                    Return _modul
                End Get
                Set(ByVal value As String)
                    _modul = value
                End Set
            End Property
            Property BereichID() As String
                Get
                    Return _bereich
                End Get
                Set(ByVal Value As String)
                    _bereich = Value
                End Set
            End Property
            ''' <summary>
            ''' Stored as text. Save left-pads it with "0" to at least two characters, so "3" is
            ''' saved and kept in the item as "03", while "123" stays as it is.
            ''' </summary>
            Property FolgeNr() As String
                Get
                    Return _folge
                End Get
                Set(ByVal Value As String)
                    _folge = Value
                End Set
            End Property
            Property Verantwortlich() As String
                Get
                    Return _verantwortlich
                End Get
                Set(ByVal Value As String)
                    _verantwortlich = Value
                End Set
            End Property
            ''' <summary>
            ''' Mapped to the ACODE column. CollectData sets it only when ACODE is exactly "J", and
            ''' Save writes "J" or "N".
            ''' </summary>
            Property LastFolge() As Boolean
                Get
                    Return _lastFolge
                End Get
                Set(ByVal Value As Boolean)
                    _lastFolge = Value
                End Set
            End Property
            Property KontrollAufgabe() As String
                Get
                    Return _aufgabe
                End Get
                Set(ByVal Value As String)
                    _aufgabe = Value
                End Set
            End Property
            Property KalenderID() As String
                Get
                    Return _kalenderID
                End Get
                Set(ByVal Value As String)
                    _kalenderID = Value
                End Set
            End Property
            ''' <summary>
            ''' Holds the ID of another step in the KPUNKTVOR column. Rename rewrites these
            ''' references when a step's ID changes.
            ''' </summary>
            Property Vorgänger() As String
                Get
                    Return _vorgängerID
                End Get
                Set(ByVal Value As String)
                    _vorgängerID = Value
                End Set
            End Property
            Property ProzessID() As String
                Get
                    Return _prozessID
                End Get
                Set(ByVal Value As String)
                    _prozessID = Value
                End Set
            End Property
            ''' <summary>
            ''' Read from and written to the NOTIZ column.
            ''' </summary>
            Property Umschreibung() As String
                Get
                    Return _umschreibung
                End Get
                Set(ByVal value As String)
                    _umschreibung = value
                End Set
            End Property
            ''' <summary>
            ''' The DLZ column. It is converted with Validation.ToInteger on read and written back
            ''' as its ToString text.
            ''' </summary>
            Property Dauer() As Integer
                Get
                    Return _dauer
                End Get
                Set(ByVal value As Integer)
                    _dauer = value
                End Set
            End Property
            ''' <summary>
            ''' Mapped to MSTEIN with the same "J"/"N" convention as LastFolge.
            ''' </summary>
            Property Meilenstein() As Boolean
                Get
                    Return _meilenStein
                End Get
                Set(ByVal Value As Boolean)
                    _meilenStein = Value
                End Set
            End Property
            ''' <summary>
            ''' The KPUNKT_ID_TOP column, which holds another step's ID. Rename updates it together
            ''' with KPUNKTVOR.
            ''' </summary>
            Property KPunktTopID() As String
                Get
                    Return _kpunktTopID
                End Get
                Set(ByVal Value As String)
                    _kpunktTopID = Value
                End Set
            End Property
            ''' <summary>
            ''' Filled from MDATUM by CollectData. Save does not write it; the user ID goes to
            ''' UpdateRow as a separate argument instead.
            ''' </summary>
            Property MutiertAm() As String
                Get
                    Return _mutiertAm
                End Get
                Set(ByVal Value As String)
                    _mutiertAm = Value
                End Set
            End Property
            ''' <summary>
            ''' Filled from BENUTZER. Like MutiertAm, it is not among the columns Save sends.
            ''' </summary>
            Property MutiertDurch() As String
                Get
                    Return _mutiertDurch
                End Get
                Set(ByVal Value As String)
                    _mutiertDurch = Value
                End Set
            End Property

#End Region

#Region "New and Collect Data"

            ''' <summary>
            ''' Starts an item that only knows its module. BEREICH, ID and FOLGE must be set before
            ''' Save, which refuses empty ones.
            ''' </summary>
            Public Sub New(ByVal modulID As String)
                _modul = modulID
            End Sub
            ''' <summary>
            ''' Used by Items.Read for each result row. It is Friend, so only this assembly builds
            ''' items from raw rows.
            ''' </summary>
            Friend Sub New(ByVal dr As DataRow)
                CollectData(dr)
            End Sub
            ''' <summary>
            ''' Reads every column by its literal name, so the DataRow must contain all of them,
            ''' which the "SELECT *" in Items.Read provides. Text columns go through Format.ToString
            ''' and DLZ through Validation.ToInteger.
            ''' </summary>
            Private Sub CollectData(ByVal dr As DataRow)
                _id = Format.ToString(dr.Item("ID"))
                _bez = Format.ToString(dr.Item("BEZ"))
                _gültigAb = Format.ToString(dr.Item("GULTIGVON"))
                _gültigBis = Format.ToString(dr.Item("GULTIGBIS"))
                _folge = Format.ToString(dr.Item("FOLGE"))
                _modul = Format.ToString(dr.Item("MODUL"))
                _bereich = Format.ToString(dr.Item("BEREICH"))
                _verantwortlich = Format.ToString(dr.Item("VERANTW"))
                _aufgabe = Format.ToString(dr.Item("AUFGABE"))
                _vorgängerID = Format.ToString(dr.Item("KPUNKTVOR"))
                _prozessID = Format.ToString(dr.Item("PROZESS_ID"))
                _kalenderID = Format.ToString(dr.Item("KALENDER_ID"))
                _umschreibung = Format.ToString(dr.Item("NOTIZ"))
                _dauer = Validation.ToInteger(dr.Item("DLZ"))

                _kpunktTopID = Format.ToString(dr.Item("KPUNKT_ID_TOP"))
                ' Each flag is reset to False first and set only for the exact value "J". "N", a
                ' lowercase "j" or an empty column all give False.
                _lastFolge = False
                If Format.ToString(dr.Item("ACODE")) = "J" Then _lastFolge = True

                _meilenStein = False
                If Format.ToString(dr.Item("MSTEIN")) = "J" Then _meilenStein = True

                _mutiertAm = Format.ToString(dr.Item("MDATUM"))
                _mutiertDurch = Format.ToString(dr.Item("BENUTZER"))
            End Sub

#End Region

#Region "Actions"

            ''' <summary>
            ''' Checks the four key and order fields in order and returns a German message for the
            ''' first empty one, without touching the database. Otherwise it pads FOLGE, turns the
            ''' flags into "J"/"N", and passes keys and values as parallel arrays to
            ''' DataLayer.UpdateRow. It returns that call's ErrorMessage; the rest of this class
            ''' treats a non-empty message as failure.
            ''' </summary>
            Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String

                If _modul.Length = 0 Then Return "MODUL nicht definiert"
                If _bereich.Length = 0 Then Return "BEREICH nicht definiert"
                If _id.Length = 0 Then Return "ID nicht definiert"
                If _folge.Length = 0 Then Return "FOLGE nicht definiert"
                ' This changes the item's own field as well, so after Save FolgeNr returns the
                ' padded value, for example "07" instead of "7".
                _folge = _folge.PadLeft(2, CChar("0"))

                Dim strLastFolge As String = "N"
                If _lastFolge Then strLastFolge = "J"
                Dim strMeilenstein As String = "N"
                If _meilenStein Then strMeilenstein = "J"

                ' MODUL, BEREICH and ID identify the row; ks and kw are matched by position.
                Dim ks() As String = {DefTbl.MODUL, DefTbl.BEREICH, DefTbl.ID}
                Dim kw() As String = {_modul, _bereich, _id}

                Dim cs() As String
                Dim vs() As String
                ' cs and vs are paired by index, so a column added to one array needs its value at
                ' the same position in the other. DLZ is sent as the text of _dauer, so 0 becomes
                ' "0".
                cs = New String() {DefTbl.BEZ, DefTbl.FOLGE, DefTbl.VERANTW, DefTbl.AUFGABE, DefTbl.ACODE, DefTbl.MSTEIN,
                                   DefTbl.KPUNKTVOR, DefTbl.PROZESS_ID, DefTbl.NOTIZ, DefTbl.DLZ, DefTbl.KPUNKT_ID_TOP,
                                   DefTbl.GULTIGVON, DefTbl.GULTIGBIS, DefTbl.KALENDER_ID}
                vs = New String() {_bez, _folge, _verantwortlich, _aufgabe, strLastFolge, strMeilenstein,
                                   _vorgängerID, _prozessID, _umschreibung, _dauer.ToString,
                                   _kpunktTopID, _gültigAb, _gültigBis, _kalenderID}
                ' Passes benutzerID and the shared provider; DataLayer.UpdateRow decides what the
                ' two trailing False arguments mean.
                Dim sqlResult As DataLayer.DbOperationResult = DataLayer.UpdateRow(Verfahrensschritt.cTableName, ks, kw, cs, vs, benutzerID, connectString, Verfahrensschritt.pt, False, False)
                Return sqlResult.ErrorMessage

            End Function

#End Region

        End Class

        ''' <summary>
        ''' Typed list of Item built on CollectionBase. The indexer casts the stored object back to
        ''' Item.
        ''' </summary>
        Public Class ItemsCollection
            Inherits System.Collections.CollectionBase

            Default Public Property Item(ByVal index As Integer) As Verfahrensschritt.Item
                Get
                    Return CType(List(index), Verfahrensschritt.Item)
                End Get
                Set(ByVal value As Verfahrensschritt.Item)
                    List(index) = value
                End Set
            End Property

            ''' <summary>
            ''' Friend, so outside code can read and replace entries through the indexer, but only
            ''' this assembly can append. Returns the index of the new entry.
            ''' </summary>
            Friend Function Add(ByVal value As Verfahrensschritt.Item) As Integer
                Return (List.Add(value))
            End Function

        End Class

        ''' <summary>
        ''' Loads the steps of one module into List. The module is fixed when the object is built
        ''' and applied on every Read.
        ''' </summary>
        Public Class Items

#Region "Members"

            Private _modul As String
            Private _items As New ItemsCollection

#End Region

#Region "Properties"

            ''' <summary>
            ''' The setter replaces the whole collection, so a later Read adds to whatever
            ''' collection was assigned.
            ''' </summary>
            Property List() As ItemsCollection
                Get
                    Return _items
                End Get
                Set(ByVal Value As ItemsCollection)
                    _items = Value
                End Set
            End Property

#End Region

#Region "bb and Read"

            Public Sub New(ByVal modulID As String)
                _modul = modulID
            End Sub

            ''' <summary>
            ''' Builds a SELECT from the stored module, an optional extra condition and a sort
            ''' order, runs it, and appends one Item per row. Both expressions are inserted into the
            ''' SQL text unchanged, so they must be SQL fragments that use KPunkt column names.
            ''' Neither may be Nothing, because their Length is read. List is not cleared first, so
            ''' rows from an earlier Read stay in it.
            ''' </summary>
            Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)

                Dim strSortExpression As String = sortExpression
                ' An empty sort expression falls back to FOLGE, so the steps come out in their
                ' sequence order.
                If strSortExpression.Length = 0 Then strSortExpression = "FOLGE"

                Dim strSql As String = "SELECT * FROM KPunkt"
                ' The module is quoted through SqlText. A filter such as "BEREICH='A'" is then
                ' joined after it with AND.
                strSql &= " WHERE MODUL='" & Verfahrensschritt.SqlText(_modul) & "'"
                If filterExpression.Length <> 0 Then strSql &= " AND " & filterExpression
                strSql &= " ORDER BY " & strSortExpression

                Dim myTable As DataTable = DataLayer.GetData(strSql, Nothing, connectString, Verfahrensschritt.pt, "", Nothing)
                ' When GetData returns Nothing, the list keeps its previous contents and the
                ' caller gets no error.
                If myTable Is Nothing Then Exit Sub

                Dim dr As DataRow
                Dim objectItem As Item

                For Each dr In myTable.Rows
                    objectItem = New Item(dr)
                    Me.List.Add(objectItem)
                Next

            End Sub

#End Region

        End Class

#End Region

#Region "Properties"

        ''' <summary>
        ''' True when KPunkt has a row in the given module and BEREICH whose FOLGE (boolCheckFolgeNr
        ''' True) or ID (False) equals strID. Rename calls it with the flag matching its own mode,
        ''' to reject a new value that is already in use.
        ''' </summary>
        Public Shared ReadOnly Property IsExisting(ByVal strModulID As String, ByVal strID As String, ByVal bereichID As String,
                                                   ByVal boolCheckFolgeNr As Boolean, ByVal connectString As String) As Boolean
            Get
                Dim strSql As String = "SELECT COUNT(LC) FROM KPunkt"
                If boolCheckFolgeNr Then
                    strSql &= " WHERE FOLGE='" & SqlText(strID) & "'"
                Else
                    strSql &= " WHERE ID='" & SqlText(strID) & "'"
                End If
                strSql &= " AND MODUL='" & SqlText(strModulID) & "'"
                strSql &= " AND BEREICH='" & SqlText(bereichID) & "'"

                Dim result As String = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, Verfahrensschritt.pt, "", Nothing)
                ' The count comes back as a string; an empty result and "0" both mean that no such
                ' row exists.
                If result.Length = 0 Or result = "0" Then Return False
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Returns full KPunkt rows of a module, optionally limited to one BEREICH. When a fallID
        ''' is given, each row also carries AUFGABE_DATUM from the PenPos or PendenzPos row of that
        ''' case, as GetSql builds it.
        ''' </summary>
        Public Shared Function ToTable(ByVal modulID As String, ByVal bereichID As String,
                                       ByVal connectString As String, Optional ByVal fallID As String = "",
                                       Optional ByVal fallZNR As String = "") As DataTable

            Dim strSql As String = GetSql(modulID, bereichID, False, fallID, fallZNR)
            Dim table As DataTable = DataLayer.GetData(strSql, Nothing, connectString, Verfahrensschritt.pt, "", Nothing)
            Return table

        End Function

        ''' <summary>
        ''' Returns a short column list for selection lists. Rows that Validation.RecIsGültig
        ''' rejects are removed, and with pAddEmptyAuswahl a row with an empty ID and BEZ "..." is
        ''' put first. Returns Nothing when GetData does.
        ''' </summary>
        Public Shared Function ToTableSelect(ByVal pModulID As String, ByVal pBereichID As String, ByVal connectString As String, Optional ByVal pAddEmptyAuswahl As Boolean = False) As DataTable

            Dim strSql As String = GetSql(pModulID, pBereichID, True)

            Dim table As DataTable = DataLayer.GetData(strSql, Nothing, connectString, Verfahrensschritt.pt, "", Nothing)
            Dim dr As DataRow
            If Not table Is Nothing Then
                For Each dr In table.Rows
                    ' For rows that come back unchanged from GetData, Delete only marks them while
                    ' the loop still walks the Rows collection. AcceptChanges afterwards takes the
                    ' marked rows out of the table.
                    If Not Validation.RecIsGültig(dr, True, "") Then _
                        dr.Delete()
                Next
                table.AcceptChanges()
            End If

            ' The placeholder is added after the filtering, so RecIsGültig never removes it.
            ' InsertAt 0 puts it ahead of the sorted rows, and its other columns are left unset.
            If Not table Is Nothing And pAddEmptyAuswahl Then
                dr = table.NewRow
                dr.Item("ID") = ""
                dr.Item("BEZ") = "..."
                table.Rows.InsertAt(dr, 0)
            End If

            Return table
        End Function
        ''' <summary>
        ''' Assembles the SELECT for ToTable and ToTableSelect. The join table is PenPos for module
        ''' "BAKO" and PendenzPos otherwise. It is added only when fallID is given, as a LEFT JOIN,
        ''' so every step is listed even without a row for that case. Example: modulID "BAKO",
        ''' bereichID "", simpleList True and no fallID give "SELECT KPunkt.ID, KPunkt.BEZ,
        ''' KPunkt.BEREICH, KPunkt.FOLGE, KPunkt.VERANTW, KPunkt.GULTIGVON, KPunkt.GULTIGBIS FROM
        ''' KPunkt WHERE KPunkt.MODUL='BAKO' ORDER BY KPunkt.BEREICH, KPunkt.FOLGE".
        ''' </summary>
        Private Shared Function GetSql(ByVal modulID As String, ByVal bereichID As String, ByVal simpleList As Boolean, Optional ByVal fallID As String = "", Optional ByVal fallZNR As String = "") As String
            Dim NTab As String = Verfahrensschritt.cTableName
            Dim PenPos As String = "PendenzPos"
            If modulID = "BAKO" Then PenPos = "PenPos"

            Dim strSql As String = "SELECT "
            If simpleList Then
                strSql &= NTab & ".ID"
                strSql &= ", " & NTab & ".BEZ"
                strSql &= ", " & NTab & ".BEREICH"
                strSql &= ", " & NTab & ".FOLGE"
                strSql &= ", " & NTab & ".VERANTW"
                strSql &= ", " & NTab & ".GULTIGVON"
                strSql &= ", " & NTab & ".GULTIGBIS"
            Else
                strSql &= NTab & ".*"
            End If
            If fallID.Length <> 0 Then
                ' This column and the JOIN below depend on the same fallID condition and must stay
                ' together; without the join, the DATUM column would name a table that is not in
                ' the query.
                strSql &= ", " & PenPos & ".DATUM AS AUFGABE_DATUM"
            End If
            strSql &= " FROM " & NTab
            If fallID.Length <> 0 Then
                strSql &= " LEFT JOIN " & PenPos & " ON (" & NTab & ".ID=" & PenPos & ".ID"
                ' Only for "PEKO" does the join also compare BEREICH. For other modules, a step ID
                ' matches join rows of any BEREICH.
                If modulID = "PEKO" Then strSql &= " AND " & NTab & ".BEREICH=" & PenPos & ".BEREICH"
                strSql &= " AND " & PenPos & ".FALLID='" & SqlText(fallID) & "'"
                ' fallZNR appears only inside the join, so it has no effect when fallID is empty.
                strSql &= " AND " & PenPos & ".ZNR='" & SqlText(fallZNR) & "')"
            End If
            strSql &= " WHERE " & NTab & ".MODUL='" & SqlText(modulID) & "'"
            ' An empty bereichID drops the BEREICH filter and returns the steps of every BEREICH,
            ' still ordered by BEREICH and then FOLGE.
            If bereichID.Length <> 0 Then strSql &= " AND " & NTab & ".BEREICH='" & SqlText(bereichID) & "'"
            strSql &= " ORDER BY " & NTab & ".BEREICH, " & NTab & ".FOLGE"
            Return strSql
        End Function


        ''' <summary>
        ''' Liefert die IDs der Verfahrensschritte, welchen Kalender-IDs zugewiesen sind. 
        ''' </summary>
        ''' <returns>List of String</returns>
        Public Shared Function GetKalenderConnectedItems(ByVal pModulID As String, ByVal pBereichID As String, ByVal connectString As String) As List(Of String)
            ' The list is created before the query and returned as it is, so the result is an
            ' empty list, never Nothing, when GetData yields no table or when no row has a
            ' non-empty KALENDER_ID after Format.ToString.
            Dim ls As New List(Of String)

            Dim strSql As String = "SELECT ID, KALENDER_ID FROM KPunkt"
            strSql &= " WHERE MODUL='" & SqlText(pModulID) & "'"
            strSql &= " AND BEREICH='" & SqlText(pBereichID) & "'"

            Dim table As DataTable = DataLayer.GetData(strSql, Nothing, connectString, Verfahrensschritt.pt, "", Nothing)

            If Not table Is Nothing Then
                Dim dr As DataRow
                Dim kalenderID As String
                For Each dr In table.Rows
                    kalenderID = Format.ToString(dr.Item("KALENDER_ID"))
                    If kalenderID.Length <> 0 Then
                        ls.Add(Format.ToString(dr.Item("ID")))
                    End If
                Next
            End If
            Return ls
        End Function

        ''' <summary>
        ''' Looks up the ID of the step with the given FOLGE in module and BEREICH. FOLGE is
        ''' compared as text, so it must be passed in its stored form, for example "05" rather than
        ''' "5".
        ''' </summary>
        Public Shared ReadOnly Property ID(ByVal modulID As String, ByVal bereichID As String, ByVal folgeNR As String, ByVal connectString As String) As String
            Get
                Dim strSql As String = "SELECT ID FROM KPunkt"
                strSql &= " WHERE MODUL='" & SqlText(modulID) & "'"
                strSql &= " AND BEREICH='" & SqlText(bereichID) & "'"
                strSql &= " AND FOLGE='" & SqlText(folgeNR) & "'"
                Dim result As String = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, Verfahrensschritt.pt, "", Nothing)
                Return result
            End Get
        End Property

        ''' <summary>
        ''' Returns the ID of the step whose AUFGABE column equals aufgabeID, not the AUFGABE value
        ''' itself. Aufgabe, further below, returns that column for a given step ID.
        ''' </summary>
        Public Shared ReadOnly Property Kontrollaufgabe(ByVal modulID As String, ByVal bereichID As String, ByVal aufgabeID As String, ByVal connectString As String) As String
            Get
                Dim strSql As String = "SELECT ID FROM KPunkt"
                strSql &= " WHERE MODUL='" & SqlText(modulID) & "'"
                strSql &= " AND BEREICH='" & SqlText(bereichID) & "'"
                strSql &= " AND AUFGABE='" & SqlText(aufgabeID) & "'"
                Dim result As String = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, Verfahrensschritt.pt, "", Nothing)
                Return result

            End Get
        End Property

        ''' <summary>
        ''' Reads and writes the VERTEILER column of one step. The getter goes through GetValue. The
        ''' setter writes via UpdateRow under the user "SYSTEM" and throws InvalidOperationException
        ''' carrying the DataLayer message when the write fails, whereas the other writers in this
        ''' class return messages.
        ''' </summary>
        Public Shared Property Verteiler(ByVal strModulID As String, ByVal strBereichID As String, ByVal strID As String, ByVal connectString As String) As String
            Get
                Return GetValue(Verfahrensschritt.DefTbl.VERTEILER, strModulID, strBereichID, strID, connectString)
            End Get
            Set(ByVal Value As String)
                ' An empty value is stored as "-", so a cleared entry reads back as "-".
                ' GetMailingListe then looks up the single ID '-'.
                If Value.Length = 0 Then Value = "-"
                Dim ks() As String = {Verfahrensschritt.DefTbl.MODUL, Verfahrensschritt.DefTbl.BEREICH, Verfahrensschritt.DefTbl.ID}
                Dim kw() As String = {strModulID, strBereichID, strID}

                Dim cs() As String
                Dim vs() As String
                cs = New String() {Verfahrensschritt.DefTbl.VERTEILER}
                vs = New String() {Value}
                Dim sqlResult As DataLayer.DbOperationResult = DataLayer.UpdateRow(Verfahrensschritt.cTableName, ks, kw, cs, vs, "SYSTEM", connectString, Verfahrensschritt.pt, False, False)
                If sqlResult.ErrorMessage.Length <> 0 Then
                    Throw New System.InvalidOperationException("Verteiler konnte in der Datenbank nicht gespeichert werden. " & sqlResult.ErrorMessage)
                End If
            End Set
        End Property

        Public Shared ReadOnly Property Bezeichnung(ByVal strModulID As String, ByVal strBereichID As String, ByVal strID As String, ByVal connectString As String) As String
            Get
                Return GetValue(Verfahrensschritt.DefTbl.BEZ, strModulID, strBereichID, strID, connectString)
            End Get
        End Property

        ''' <summary>
        ''' Returns the DLZ column as text, unlike Item.Dauer, which is an Integer.
        ''' </summary>
        Public Shared ReadOnly Property Dauer(ByVal strModulID As String, ByVal strBereichID As String, ByVal strID As String, ByVal connectString As String) As String
            Get
                Return GetValue(Verfahrensschritt.DefTbl.DLZ, strModulID, strBereichID, strID, connectString)
            End Get
        End Property

        Public Shared ReadOnly Property Verantwortlich(ByVal strModulID As String, ByVal strBereichID As String, ByVal strID As String, ByVal connectString As String) As String
            Get
                Return GetValue(Verfahrensschritt.DefTbl.VERANTW, strModulID, strBereichID, strID, connectString)
            End Get
        End Property

        Public Shared ReadOnly Property Vorgänger(ByVal strModulID As String, ByVal strBereichID As String, ByVal strID As String, ByVal connectString As String) As String
            Get
                Return GetValue(Verfahrensschritt.DefTbl.KPUNKTVOR, strModulID, strBereichID, strID, connectString)
            End Get
        End Property

        Public Shared ReadOnly Property Aufgabe(ByVal strModulID As String, ByVal strBereichID As String, ByVal strID As String, ByVal connectString As String) As String
            Get
                Return GetValue(Verfahrensschritt.DefTbl.AUFGABE, strModulID, strBereichID, strID, connectString)
            End Get
        End Property

        ''' <summary>
        ''' Returns FOLGE as stored; Aufheben pads the result to two characters before using it.
        ''' </summary>
        Public Shared ReadOnly Property FolgeNr(ByVal strModulID As String, ByVal strBereichID As String, ByVal strID As String, ByVal connectString As String) As String
            Get
                Return GetValue(Verfahrensschritt.DefTbl.FOLGE, strModulID, strBereichID, strID, connectString)
            End Get
        End Property

        Public Shared ReadOnly Property ProzessNr(ByVal strModulID As String, ByVal strBereichID As String, ByVal strID As String, ByVal connectString As String) As String
            Get
                Return GetValue(Verfahrensschritt.DefTbl.PROZESS_ID, strModulID, strBereichID, strID, connectString)
            End Get
        End Property

        ''' <summary>
        ''' True for "J" in ACODE in either letter case, so "j" also counts. Item.LastFolge accepts
        ''' only the uppercase "J".
        ''' </summary>
        Public Shared ReadOnly Property LetzterSchritt(ByVal strModulID As String, ByVal strBereichID As String, ByVal strID As String, ByVal connectString As String) As Boolean
            Get
                Dim result As String = GetValue(Verfahrensschritt.DefTbl.ACODE, strModulID, strBereichID, strID, connectString)
                If result.ToUpper = "J" Then Return True
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The lookup behind the single-column properties. columnBEZ is put into the SELECT list as
        ''' it is, so callers pass a DefTbl constant; module, BEREICH and ID are quoted through
        ''' SqlText.
        ''' </summary>
        Private Shared Function GetValue(ByVal columnBEZ As String, ByVal modulID As String, ByVal bereichID As String, ByVal pID As String, ByVal connectString As String) As String
            Dim strSql As String = "SELECT " & columnBEZ & " FROM KPunkt"
            strSql &= " WHERE MODUL='" & SqlText(modulID) & "'"
            strSql &= " AND BEREICH='" & SqlText(bereichID) & "'"
            strSql &= " AND ID='" & SqlText(pID) & "'"
            Dim result As String = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, Verfahrensschritt.pt, "", Nothing)
            Return result
        End Function

        ''' <summary>
        ''' Prepares a value for a single-quoted SQL literal by doubling each quote, so "a'b"
        ''' becomes "a''b". Nothing turns into an empty string, which the query then compares as ''.
        ''' </summary>
        Private Shared Function SqlText(ByVal value As String) As String
            If value Is Nothing Then Return String.Empty
            Return value.Replace("'", "''")
        End Function
        ''' <summary>
        ''' Returns the ID of the step in this module and BEREICH whose ACODE is the uppercase "J",
        ''' the value Item.LastFolge and Save use for the last step.
        ''' </summary>
        Public Shared Function LastVerfahrensschritt(ByVal modulID As String, ByVal bereichID As String, ByVal connectString As String) As String
            Dim strSql As String = "SELECT ID From KPunkt"
            strSql &= " WHERE MODUL='" & SqlText(modulID) & "'"
            strSql &= " AND BEREICH='" & SqlText(bereichID) & "'"
            strSql &= " AND ACODE='J'"
            Dim strID As String = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, Verfahrensschritt.pt, "", Nothing)

            Return strID
        End Function

        ''' <summary>
        ''' Opens the HeaderItem of the BEREICH and reports whether any of FOLGE1 to FOLGE4 equals
        ''' folgeNr. When Open fails, the result is False. The comparison is plain text, so "5" and
        ''' "05" do not match. Rename uses this for PEKO to refuse renumbering a FOLGE that the
        ''' header holds.
        ''' </summary>
        Public Shared ReadOnly Property FolgeHasReferenzHeaderPen(ByVal bereichID As String, ByVal folgeNr As String, ByVal connectString As String) As Boolean
            Get
                Dim result As Boolean = False
                Dim header As New HeaderItem
                If header.Open(bereichID, connectString) Then
                    If header.FOLGE1 = folgeNr Or header.FOLGE2 = folgeNr Or header.FOLGE3 = folgeNr Or header.FOLGE4 = folgeNr Then
                        result = True
                    End If
                End If
                Return result
            End Get

        End Property

        ''' <summary>
        ''' Reports whether pFolgeNr is one of the four FOLGE values in the BAKO parameters. Only
        ''' BakoBauEingang is padded with "0" before comparing, so "3" there matches "03". The other
        ''' three must already equal pFolgeNr character for character.
        ''' </summary>
        Public Shared Function IsFolgeNrProgSettings(ByVal pFolgeNr As String, ByVal params As Mandant.CurrentParameter) As Boolean

            If params.BakoBauEingang.PadLeft(2, "0"c) = pFolgeNr Then Return True
            If params.BakoBauBewilligung = pFolgeNr Then Return True
            If params.BakoBauBeginn = pFolgeNr Then Return True
            If params.BakoBauEnde = pFolgeNr Then Return True

            Return False
        End Function

        ''' <summary>
        ''' Turns a step's VERTEILER entry into a list from MyInternCode. The entry is split at ";"
        ''' and each part is trimmed and quoted, so "A; B" gives "('A', 'B')". The OPTION3 values of
        ''' the VERTEILER group rows with those IDs are then combined by Format.InRange with ";".
        ''' aufgabeID is passed as the step ID for the Verteiler lookup. Returns an empty string
        ''' when the entry is empty or the query yields no table.
        ''' </summary>
        Public Shared Function GetMailingListe(ByVal modulID As String, ByVal bereichID As String, ByVal aufgabeID As String, ByVal connectString As String) As String
            Dim MailingListe As String = String.Empty
            Dim strVerteiler As String = Verfahrensschritt.Verteiler(modulID, bereichID, aufgabeID, connectString)
            If strVerteiler.Length <> 0 Then
                Dim sParts() As String = strVerteiler.Split(";"c)
                Dim strRole As String = String.Empty
                For i As Integer = 0 To sParts.Length - 1
                    strRole &= "'" & SqlText(sParts(i).Trim) & "', "
                Next
                If strRole.Length <> 0 Then
                    ' Cuts the trailing ", " left by the loop, then wraps the list in parentheses
                    ' for the IN clause.
                    strRole = strRole.Substring(0, strRole.Length - 2)
                    strRole = "(" & strRole & ")"
                    Dim strSql As String = "SELECT OPTION3 FROM MyInternCode"
                    strSql &= " WHERE GRUPPE='VERTEILER'"
                    strSql &= " AND ID IN " & strRole
                    Dim dt As DataTable
                    dt = DataLayer.GetData(strSql, Nothing, connectString, Verfahrensschritt.pt, "", Nothing)
                    If Not dt Is Nothing Then
                        MailingListe = Format.InRange(dt, "OPTION3", False, ";")
                    End If
                End If
            End If

            Return MailingListe
        End Function

#End Region

#Region "Functions"

        ''' <summary>
        ''' Removes one KPunkt row unless HasReferenzItems finds rows that still use its ID. The
        ''' result always has two entries: a message in 0 and, after a database failure, the
        ''' DataLayer message in 1. Both stay empty on success.
        ''' </summary>
        Public Shared Function Delete(ByVal strModulID As String, ByVal strBereichID As String, ByVal strID As String, ByVal connectString As String) As String()
            Dim errMsg() As String = {"", ""}

            If strModulID.Length = 0 Then
                errMsg(0) = "MODUL nicht definiert."
                Return errMsg
            End If
            If strBereichID.Length = 0 Then
                errMsg(0) = "BEREICH nicht definiert."
                Return errMsg
            End If
            If strID.Length = 0 Then
                errMsg(0) = "ID Kpunkt nicht definiert."
                Return errMsg
            End If

            ' The reference check comes first, so a step still used in the module's position table
            ' is not deleted here. For modules other than the three that HasReferenzItems handles,
            ' the check always passes.
            If Verfahrensschritt.HasReferenzItems(strModulID, strBereichID, strID, connectString) Then
                errMsg(0) = "Bei Verfahrensschritt " & strID & " sind Referenzen vorhanden. Satz kann nicht entfernt werden."
            Else
                Dim SortStrArray() As String = {DefTbl.MODUL, DefTbl.BEREICH, DefTbl.ID}
                Dim SortValArray() As String = {strModulID, strBereichID, strID}
                ' Einträge in der Tabelle KPunkt löschen
                Dim sqlResult As DataLayer.DbOperationResult = DataLayer.DeleteRow(Verfahrensschritt.cTableName, SortStrArray, SortValArray, connectString, Verfahrensschritt.pt)
                If sqlResult.ErrorMessage.Length <> 0 Then
                    errMsg(0) = "Verfahrensschritt konnte in der Datenbank nicht gelöscht werden."
                    errMsg(1) = sqlResult.ErrorMessage
                End If

            End If

            Return errMsg
        End Function

        ''' <summary>
        ''' Counts the rows with the same ID and BEREICH in the table that holds references for the
        ''' module: PenPos for "BAKO", PendenzPos for "PEKO" and ProjTermin for "PROJ". ProjTermin
        ''' keeps the BEREICH in ART. Any other module returns False without a query, so Delete goes
        ''' ahead.
        ''' </summary>
        Private Shared Function HasReferenzItems(ByVal strModulID As String, ByVal strBereichID As String, ByVal strID As String, ByVal connectString As String) As Boolean

            Dim refTable As String = String.Empty
            If strModulID = "BAKO" Then
                refTable = "PenPos"
            ElseIf strModulID = "PEKO" Then
                refTable = "PendenzPos"
            ElseIf strModulID = "PROJ" Then
                refTable = "ProjTermin"
            Else
                Return False
            End If

            Dim strSql As String = "SELECT COUNT(LC) FROM " & refTable
            strSql &= " Where ID='" & SqlText(strID) & "'"
            If strModulID = "PROJ" Then
                strSql &= " And ART='" & SqlText(strBereichID) & "'"
            Else
                strSql &= " And BEREICH='" & SqlText(strBereichID) & "'"
            End If
            Dim result As String = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, Verfahrensschritt.pt, "", Nothing)

            If result.Length = 0 Or result = "0" Then Return False
            Return True
        End Function

        ''' <summary>
        ''' Changes either a step's ID (boolRenameFolgeNr False) or its FOLGE (True), and carries
        ''' the change into the tables that reference it. For an ID rename, strKeyID must equal
        ''' strValue_Old. For a FOLGE rename, strKeyID is the step's ID and limits every update to
        ''' that step. Returns the same two-entry message array as Delete.
        ''' </summary>
        Public Shared Function Rename(ByVal pModulID As String, ByVal pBereichID As String, ByVal strKeyID As String,
                                      ByVal strValue_Old As String, ByVal strValue_New As String,
                                      ByVal boolRenameFolgeNr As Boolean,
                                      ByVal connectString As String) As String()
            Dim errMsg() As String = {"", ""}

            If pModulID.Length = 0 Then
                errMsg(0) = "MODUL nicht definiert."
                Return errMsg
            End If
            If pBereichID.Length = 0 Then
                errMsg(0) = "BEREICH nicht definiert."
                Return errMsg
            End If
            If strValue_Old.Length = 0 Then
                errMsg(0) = "ID Kpunkt ALT nicht definiert."
                Return errMsg
            End If
            If strValue_New.Length = 0 Then
                errMsg(0) = "ID Kpunkt NEU nicht definiert."
                Return errMsg
            End If
            ' In an ID rename the key and the old value name the same step, so a mismatch means
            ' the caller named two different steps.
            If Not boolRenameFolgeNr Then
                If Not strKeyID = strValue_Old Then
                    errMsg(0) = "ID Kpunkt Neu stimmt nicht mit ID ALT überein."
                    Return errMsg
                End If
            End If

            ' strColumn is the column that changes in KPunkt and in the module's position table.
            ' The KPUNKT columns of other tables are changed only in an ID rename.
            Dim strColumn As String = "ID"
            If boolRenameFolgeNr Then
                strColumn = "FOLGE"
                ' The new FOLGE must be a whole number. It is then padded, so "4" becomes "04",
                ' the same two-character form that Save writes.
                If Not Validation.IsGanzzahl(strValue_New) Then
                    errMsg(0) = "FOLGE nicht nummerisch"
                    Return errMsg
                End If
                strValue_New = strValue_New.PadLeft(2, "0"c)

                ' For BAKO, a FOLGE held in the program parameters is not renumbered. The old
                ' value is passed unpadded, so only BakoBauEingang gets padding in that
                ' comparison.
                If pModulID = "BAKO" Then
                    Dim params As New Mandant.CurrentParameter(Mandant.GruppeCd.BAKO, connectString, False)
                    Dim strFolgeNr As String = strValue_Old

                    Dim response As Boolean = False '--- Check, ob Verfahrensschritt mit dieser Folge-Nr in den Programmeinstellungen hinterlegt ist
                    If Verfahrensschritt.IsFolgeNrProgSettings(strFolgeNr, params) Then response = True

                    If response Then
                        errMsg(0) = "Folge-Nr «" & strValue_Old & "» in den Programmeinstellungen hinterlegt. Datensatz kann nicht umgeteilt werden."
                        Return errMsg
                    End If

                ElseIf pModulID = "PEKO" Then
                    ' For PEKO, a FOLGE that appears among FOLGE1 to FOLGE4 of the BEREICH's
                    ' header is not renumbered.
                    Dim response As Boolean = False

                    '------------ PEKO Verfahrensschritt mit Referenz auf Tabelle HeaderPen --------------------
                    If Verfahrensschritt.FolgeHasReferenzHeaderPen(pBereichID, strValue_Old, connectString) Then response = True

                    If response Then
                        errMsg(0) = "Folge-Nr «" & strValue_Old & "» in Tabelle «HeaderPen» eingetragen. Datensatz kann nicht umgeteilt werden."
                        Return errMsg
                    End If
                End If
            End If

            ' Checks the same column as the rename, so an existing ID blocks an ID rename and an
            ' existing FOLGE blocks a FOLGE rename, within the same module and BEREICH. For a
            ' FOLGE rename it checks the padded new value.
            If Verfahrensschritt.IsExisting(pModulID, strValue_New, pBereichID, boolRenameFolgeNr, connectString) Then
                errMsg(0) = "Datensatz " & strValue_New & " besteht bereits."
                Return errMsg
            End If

            '------------fachlich abhängige Tabellen behandeln -------------------------------------
            If pModulID = "BAKO" Then

                ' Each dependent table is updated only if DbTableExists finds it; a database
                ' without that table skips the step without a message.
                If DbTableExists("PenPos", connectString, Verfahrensschritt.pt, "LC") Then
                    Dim strSql As String = "Update PenPos"
                    strSql &= " Set " & strColumn & "='" & SqlText(strValue_New) & "'"
                    strSql &= " Where " & strColumn & "='" & SqlText(strValue_Old) & "'"
                    strSql &= " And BEREICH='" & SqlText(pBereichID) & "'"
                    ' In a FOLGE rename, the ID condition limits the change to the rows of this
                    ' one step.
                    If boolRenameFolgeNr Then strSql &= " And ID='" & SqlText(strKeyID) & "'"
                    ' Each statement runs on its own. When one fails, the method returns at once,
                    ' and the statements already run stay applied.
                    Dim dbResult As DbOperationResult = DataLayer.ExecuteSqlCommand(strSql, connectString, Verfahrensschritt.pt)
                    If dbResult.ErrorMessage.Length <> 0 Then
                        errMsg(0) = "Rename: " & strColumn & " konnte in der Tabelle PenPos nicht aktualisiert werden."
                        errMsg(1) = dbResult.ErrorMessage
                        Return errMsg
                    End If
                End If

                'Tabellen, deren Spalte «KPUNKT» nur über die Spalte «FOLGE» referenzieren. 
                If Not boolRenameFolgeNr Then
                    Dim strTables_Bako() As String = New String() {"PenPosFolge", "PenAufgabe", "ProjTermin"}
                    For Each strTable As String In strTables_Bako
                        If DbTableExists(strTable, connectString, Verfahrensschritt.pt, "LC") Then
                            Dim strSql As String = "Update " & strTable
                            strSql &= " Set KPUNKT='" & SqlText(strValue_New) & "'"
                            strSql &= " Where KPUNKT='" & SqlText(strValue_Old) & "'"
                            ' ProjTermin stores the BEREICH value in ART; the other two tables
                            ' store it in BEREICH.
                            If strTable = "ProjTermin" Then
                                strSql &= " And ART='" & SqlText(pBereichID) & "'"
                            Else
                                strSql &= " And BEREICH='" & SqlText(pBereichID) & "'"
                            End If
                            Dim dbResult As DbOperationResult = DataLayer.ExecuteSqlCommand(strSql, connectString, Verfahrensschritt.pt)
                            If dbResult.ErrorMessage.Length <> 0 Then
                                errMsg(0) = "Rename: KPUNKT konnte in der Tabelle " & strTable & " nicht aktualisiert werden."
                                errMsg(1) = dbResult.ErrorMessage
                                Return errMsg
                            End If
                        End If
                    Next
                End If

            ElseIf pModulID = "PEKO" Then
                ' PEKO follows the same pattern as BAKO, using PendenzPos and PendenzPosFolge.
                If DbTableExists("PendenzPos", connectString, Verfahrensschritt.pt, "LC") Then
                    Dim strSql As String = "Update PendenzPos"
                    strSql &= " Set " & strColumn & "='" & SqlText(strValue_New) & "'"
                    strSql &= " Where " & strColumn & "='" & SqlText(strValue_Old) & "'"
                    strSql &= " And BEREICH='" & SqlText(pBereichID) & "'"
                    If boolRenameFolgeNr Then strSql &= " And ID='" & SqlText(strKeyID) & "'"
                    Dim dbResult As DbOperationResult = DataLayer.ExecuteSqlCommand(strSql, connectString, Verfahrensschritt.pt)
                    If dbResult.ErrorMessage.Length <> 0 Then
                        errMsg(0) = "Rename: " & strColumn & " konnte in der Tabelle PendenzPos nicht aktualisiert werden."
                        errMsg(1) = dbResult.ErrorMessage
                        Return errMsg
                    End If
                End If

                'Tabellen, deren Spalte «KPUNKT» nur über die Spalte «FOLGE» referenzieren. 
                If Not boolRenameFolgeNr Then
                    If DbTableExists("PendenzPosFolge", connectString, Verfahrensschritt.pt, "LC") Then
                        Dim strSql As String = "Update PendenzPosFolge"
                        strSql &= " Set KPUNKT='" & SqlText(strValue_New) & "'"
                        strSql &= " Where KPUNKT='" & SqlText(strValue_Old) & "'"
                        strSql &= " And BEREICH='" & SqlText(pBereichID) & "'"
                        Dim dbResult As DbOperationResult = DataLayer.ExecuteSqlCommand(strSql, connectString, Verfahrensschritt.pt)
                        If dbResult.ErrorMessage.Length <> 0 Then
                            errMsg(0) = "Rename: KPUNKT konnte in der Tabelle PendenzPosFolge nicht aktualisiert werden."
                            errMsg(1) = dbResult.ErrorMessage
                            Return errMsg
                        End If
                    End If
                End If

            ElseIf pModulID = "PROJ" Then

                ' For PROJ, both updates sit inside the existence check for ProjTermin. In an ID
                ' rename, both its ID and its KPUNKT column move to the new value.
                If DbTableExists("ProjTermin", connectString, Verfahrensschritt.pt, "LC") Then
                    Dim strSql As String = "Update ProjTermin"
                    strSql &= " Set " & strColumn & "='" & SqlText(strValue_New) & "'"
                    strSql &= " Where " & strColumn & "='" & SqlText(strValue_Old) & "'"
                    strSql &= " And ART='" & SqlText(pBereichID) & "'"
                    If boolRenameFolgeNr Then strSql &= " And ID='" & SqlText(strKeyID) & "'"
                    Dim dbResult As DbOperationResult = DataLayer.ExecuteSqlCommand(strSql, connectString, Verfahrensschritt.pt)
                    If dbResult.ErrorMessage.Length <> 0 Then
                        errMsg(0) = "Rename: " & strColumn & " konnte in der Tabelle ProjTermin nicht aktualisiert werden."
                        errMsg(1) = dbResult.ErrorMessage
                        Return errMsg
                    End If

                    'Tabellen, deren Spalte «KPUNKT» nur über die Spalte «FOLGE» referenzieren. 
                    If Not boolRenameFolgeNr Then
                        strSql = "Update ProjTermin"
                        strSql &= " Set KPUNKT='" & SqlText(strValue_New) & "'"
                        strSql &= " Where KPUNKT='" & SqlText(strValue_Old) & "'"
                        strSql &= " And ART='" & SqlText(pBereichID) & "'"
                        dbResult = DataLayer.ExecuteSqlCommand(strSql, connectString, Verfahrensschritt.pt)
                        If dbResult.ErrorMessage.Length <> 0 Then
                            errMsg(0) = "Rename: KPUNKT konnte in der Tabelle ProjTermin nicht aktualisiert werden."
                            errMsg(1) = dbResult.ErrorMessage
                            Return errMsg
                        End If
                    End If

                End If
            End If

            '------------fachlich unabhängige Tabellen behandeln -------------------------------------
            If Not boolRenameFolgeNr Then
                ' These tables are handled for every module, after the module branch, and only in
                ' an ID rename. Both filter by MODUL, and QmsPendenz keeps the BEREICH in
                ' GEBEREICH.
                If DbTableExists("Verfahren", connectString, Verfahrensschritt.pt, "LC") Then
                    Dim strSql As String = "Update Verfahren"
                    strSql &= " Set ID='" & SqlText(strValue_New) & "'"
                    strSql &= " Where ID='" & SqlText(strValue_Old) & "'"
                    strSql &= " And BEREICH='" & SqlText(pBereichID) & "'"
                    strSql &= " And MODUL='" & SqlText(pModulID) & "'"
                    Dim dbResult As DbOperationResult = DataLayer.ExecuteSqlCommand(strSql, connectString, Verfahrensschritt.pt)
                    If dbResult.ErrorMessage.Length <> 0 Then
                        errMsg(0) = "Rename: ID konnte in der Tabelle Verfahren nicht aktualisiert werden."
                        errMsg(1) = dbResult.ErrorMessage
                        Return errMsg
                    End If
                End If

                If DbTableExists("QmsPendenz", connectString, Verfahrensschritt.pt, "LC") Then
                    Dim strSql As String = "Update QmsPendenz"
                    strSql &= " Set KPUNKT='" & SqlText(strValue_New) & "'"
                    strSql &= " Where KPUNKT='" & SqlText(strValue_Old) & "'"
                    strSql &= " And GEBEREICH='" & SqlText(pBereichID) & "'"
                    strSql &= " And MODUL='" & SqlText(pModulID) & "'"
                    Dim dbResult As DbOperationResult = DataLayer.ExecuteSqlCommand(strSql, connectString, Verfahrensschritt.pt)
                    If dbResult.ErrorMessage.Length <> 0 Then
                        errMsg(0) = "Rename: KPUNKT konnte in der Tabelle QmsPendenz nicht aktualisiert werden."
                        errMsg(1) = dbResult.ErrorMessage
                        Return errMsg
                    End If
                End If

                ' Handles references between steps inside KPunkt: other steps whose KPUNKTVOR or
                ' KPUNKT_ID_TOP held the old ID now point to the new one.
                Dim sqlCommand As String = "UPDATE KPunkt"
                sqlCommand &= " SET KPUNKTVOR='" & SqlText(strValue_New) & "'"
                sqlCommand &= " Where KPUNKTVOR='" & SqlText(strValue_Old) & "'"
                sqlCommand &= " And BEREICH='" & SqlText(pBereichID) & "'"
                sqlCommand &= " And MODUL='" & SqlText(pModulID) & "'"
                Dim sqlResult As DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(sqlCommand, connectString, Verfahrensschritt.pt)
                If sqlResult.ErrorMessage.Length <> 0 Then
                    errMsg(0) = "Rename: KPUNKTVOR konnte in der Tabelle KPunkt nicht aktualisiert werden."
                    errMsg(1) = sqlResult.ErrorMessage
                    Return errMsg
                End If

                sqlCommand = "UPDATE KPunkt"
                sqlCommand &= " SET KPUNKT_ID_TOP='" & SqlText(strValue_New) & "'"
                sqlCommand &= " Where KPUNKT_ID_TOP='" & SqlText(strValue_Old) & "'"
                sqlCommand &= " And BEREICH='" & SqlText(pBereichID) & "'"
                sqlCommand &= " And MODUL='" & SqlText(pModulID) & "'"
                sqlResult = DataLayer.ExecuteSqlCommand(sqlCommand, connectString, Verfahrensschritt.pt)
                If sqlResult.ErrorMessage.Length <> 0 Then
                    errMsg(0) = "Rename: KPUNKT_ID_TOP konnte in der Tabelle KPunkt nicht aktualisiert werden."
                    errMsg(1) = sqlResult.ErrorMessage
                    Return errMsg
                End If

            End If

            '------------ Tabelle KPUNKT -------------------------------------
            Dim strSql_Kpunkt As String = "UPDATE KPunkt"
            ' The step itself changes last, after every referencing table has been moved. In a
            ' FOLGE rename, the ID condition makes sure only this step gets the new FOLGE. An
            ' error here is stored in errMsg and returned by the final Return, not by an early
            ' exit.
            strSql_Kpunkt &= " SET " & strColumn & "='" & SqlText(strValue_New) & "'"
            strSql_Kpunkt &= " WHERE " & strColumn & "='" & SqlText(strValue_Old) & "'"
            strSql_Kpunkt &= " And BEREICH='" & SqlText(pBereichID) & "'"
            strSql_Kpunkt &= " And MODUL='" & SqlText(pModulID) & "'"
            If boolRenameFolgeNr Then strSql_Kpunkt &= " And ID='" & SqlText(strKeyID) & "'"
            Dim sqlResult_Kpunkt As DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(strSql_Kpunkt, connectString, Verfahrensschritt.pt)
            If sqlResult_Kpunkt.ErrorMessage.Length <> 0 Then
                errMsg(0) = "Rename: " & strColumn & " konnte in der Tabelle KPunkt nicht aktualisiert werden."
                errMsg(1) = sqlResult_Kpunkt.ErrorMessage
            End If
            Return errMsg

        End Function

        ''' <summary>
        ''' Merges step pValue_Old into pValue_New for any module except PROJ. For each case (FALLID
        ''' and ZNR) that refers to the old step, the reference is switched to the new step, or
        ''' removed when that case already refers to the new step. The old KPunkt row is then
        ''' removed through Delete, whose result becomes the return value.
        ''' </summary>
        Public Shared Function Aufheben(ByVal pModulID As String, ByVal pBereichID As String, ByVal pValue_Old As String, ByVal pValue_New As String, ByVal connectString As String) As String()
            Dim errMsg() As String = {"", ""}

            If pModulID.Length = 0 Then
                errMsg(0) = "MODUL nicht definiert."
                Return errMsg
            End If
            If pBereichID.Length = 0 Then
                errMsg(0) = "BEREICH nicht definiert."
                Return errMsg
            End If
            If pValue_Old.Length = 0 Then
                errMsg(0) = "ID Kpunkt ALT nicht definiert."
                Return errMsg
            End If
            If pValue_New.Length = 0 Then
                errMsg(0) = "ID Kpunkt NEU nicht definiert."
                Return errMsg
            End If
            If pValue_Old = pValue_New Then
                errMsg(0) = "ID Verfahrensschritte sind identisch. Aktion abgebrochen."
                Return errMsg
            End If
            ' PROJ is rejected before any change is made; the table lists below name only the
            ' tables used for the other modules.
            If pModulID = "PROJ" Then
                errMsg(0) = "Diese Methode ist für Projektschritte nicht implementiert"
                Return errMsg
            End If


            ' The padded FOLGE of the target step, so "7" becomes "07". It is written into the
            ' PenPos or PendenzPos rows that move to the new step, so their FOLGE matches that
            ' step.
            Dim strFolgeNr As String = Verfahrensschritt.FolgeNr(pModulID, pBereichID, pValue_New, connectString)

            strFolgeNr = strFolgeNr.PadLeft(2, "0"c)

            'Tabellen und Felder definieren 
            Dim strTables() As String = New String() {"PendenzPos", "PendenzPosFolge", "Verfahren", "QmsPendenz"}
            ' strTables and strFields are read by the same index, so a table added to one array
            ' needs its step column at the same position in the other. BAKO replaces both arrays
            ' with its own five entries.
            Dim strFields() As String = New String() {"ID", "KPUNKT", "ID", "KPUNKT"}

            If pModulID = "BAKO" Then
                strTables = New String() {"PenPos", "PenPosFolge", "PenAufgabe", "Verfahren", "QmsPendenz"}
                strFields = New String() {"ID", "KPUNKT", "KPUNKT", "ID", "KPUNKT"}
            End If

            'Incl, ReferenceID vergleichen
            Dim i As Integer
            For i = 0 To strTables.Length - 1
                Dim strSqlSelect As String = ""
                If DbTableExists(strTables(i), connectString, Verfahrensschritt.pt, "LC") Then
                    ' QmsPendenz names its case columns GENR and GEZNR and its BEREICH GEBEREICH.
                    ' The aliases let the loop read FALLID and ZNR the same way for every table.
                    If strTables(i) = "QmsPendenz" Then
                        strSqlSelect = "SELECT GENR As FALLID, GEZNR As ZNR, " & strFields(i)
                        strSqlSelect &= " FROM " & strTables(i)
                        strSqlSelect &= " WHERE GEBEREICH='" & SqlText(pBereichID) & "'"
                        strSqlSelect &= " And MODUL='" & SqlText(pModulID) & "'"
                    Else
                        strSqlSelect = "SELECT FALLID, ZNR, " & strFields(i)
                        strSqlSelect &= " FROM " & strTables(i)
                        strSqlSelect &= " WHERE BEREICH='" & SqlText(pBereichID) & "'"
                        If strTables(i) = "Verfahren" Then strSqlSelect &= " And MODUL='" & SqlText(pModulID) & "'"
                    End If
                    ' Loads the rows that point to either step, so the decision for each old
                    ' reference can be made from this one table without a query per row.
                    strSqlSelect &= " And " & strFields(i) & " In ('" & SqlText(pValue_New) & "','" & SqlText(pValue_Old) & "')"

                    Dim dt As DataTable = DataLayer.GetData(strSqlSelect, Nothing, connectString, Verfahrensschritt.pt, "", Nothing)
                    If Not dt Is Nothing Then
                        Dim dr As DataRow
                        For Each dr In dt.Rows
                            Dim currentFallID As String = Format.ToString(dr.Item("FALLID"))
                            Dim currentZNR As String = Format.ToString(dr.Item("ZNR"))
                            Dim currentSchritt As String = Format.ToString(dr.Item(strFields(i)))
                            ' Rows for the new step are loaded only for the lookup below; only
                            ' references to the old step are changed.
                            If currentSchritt = pValue_Old Then
                                'Testen, ob Ersatz-Folgeschritt bereits vorhanden
                                Dim strFilterExpression As String = strFields(i) & "='" & SqlText(pValue_New) & "'"
                                strFilterExpression &= " And FALLID='" & SqlText(currentFallID) & "'"
                                strFilterExpression &= " And ZNR='" & SqlText(currentZNR) & "'"
                                ' Example: rows (F1, 1, old), (F1, 1, new) and (F2, 1, old). For
                                ' F1 the filter finds the new row, so the old row is deleted. For
                                ' F2 it finds nothing, so the old row is updated to the new step.
                                ' The decisions use the rows as loaded, not the changes made
                                ' earlier in this loop.
                                Dim drs() As DataRow = dt.Select(strFilterExpression)
                                If drs.Length = 0 Then
                                    '------------ Update
                                    strSqlSelect = "UPDATE " & strTables(i)
                                    strSqlSelect &= " SET " & strFields(i) & "='" & SqlText(pValue_New) & "'"
                                    ' Only the position tables carry a FOLGE that follows the
                                    ' step, so only they get strFolgeNr.
                                    If strTables(i) = "PendenzPos" Or strTables(i) = "PenPos" Then
                                        strSqlSelect &= ", FOLGE='" & SqlText(strFolgeNr) & "'"
                                    End If
                                    strSqlSelect &= " WHERE " & strFields(i) & "='" & SqlText(pValue_Old) & "'"
                                Else
                                    '------------ Delete
                                    strSqlSelect = "DELETE FROM " & strTables(i)
                                    strSqlSelect &= " WHERE " & strFields(i) & "='" & SqlText(pValue_Old) & "'"
                                End If

                                '------------ Additional Param
                                If strTables(i) = "QmsPendenz" Then
                                    ' The case and BEREICH conditions limit each UPDATE or DELETE
                                    ' to the case of the current row; without them, the statement
                                    ' would change the old step in every case at once.
                                    strSqlSelect &= " And GEBEREICH='" & SqlText(pBereichID) & "'"
                                    strSqlSelect &= " And GENR='" & SqlText(currentFallID) & "'"
                                    strSqlSelect &= " And GEZNR='" & SqlText(currentZNR) & "'"
                                    strSqlSelect &= " And MODUL='" & SqlText(pModulID) & "'"
                                Else
                                    strSqlSelect &= " And BEREICH='" & SqlText(pBereichID) & "'"
                                    strSqlSelect &= " And FALLID='" & SqlText(currentFallID) & "'"
                                    strSqlSelect &= " And ZNR='" & SqlText(currentZNR) & "'"
                                    If strTables(i) = "Verfahren" Then strSqlSelect &= " And MODUL='" & SqlText(pModulID) & "'"
                                End If

                                '------------ Exec SqlCommand
                                Dim dbResult As DbOperationResult = DataLayer.ExecuteSqlCommand(strSqlSelect, connectString, Verfahrensschritt.pt)
                                ' Stops at the first failure; changes already made for earlier
                                ' rows and tables remain.
                                If dbResult.ErrorMessage.Length <> 0 Then
                                    errMsg(0) = "Rename: " & strFields(i) & " konnte in der Tabelle " & strTables(i) & " nicht aktualisiert werden."
                                    errMsg(1) = dbResult.ErrorMessage
                                    Return errMsg
                                End If

                            End If
                        Next
                    End If
                End If
            Next

            'Kpunkt löschen
            errMsg = Verfahrensschritt.Delete(pModulID, pBereichID, pValue_Old, connectString)

            ' When every table step succeeded, this is Delete's result. Delete still refuses
            ' removal if HasReferenzItems finds rows that use the old ID.
            Return errMsg

        End Function

#End Region

    End Class
End Namespace
