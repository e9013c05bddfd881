' Loads, saves and maintains grave records in the Grab table, and keeps the tables that refer to a
' grave in step when that grave is deleted, renumbered or reassigned. Item holds one row.
' Items.Read builds a SELECT, optionally joined with MyInternCode rows of group GRABART, and turns
' each returned row into an Item inside an ItemsCollection. The shared members work directly on
' the database with SQL text built here, escaping literal values through SqlValue, and report
' failures through returned strings. Delete, Rename and Neuzuteilung first update or remove
' PendenzAdr and GrabKonzession rows through BearbeiteFolgeTabellen, and only then change the Grab
' row itself.
Imports gecko.[lib].Runtime
Imports gecko.[lib].Data
Imports gecko.[lib].Karteien.Grab.DefTbl


Namespace Karteien

    Public Class Grab
        ''' <summary>
        ''' Used both as the FROM target and as the column prefix in Read, GetItemByGrabNr and
        ''' GetItemById. GetGrabesruhe spells the table out as literal text, so both must change
        ''' together.
        ''' </summary>
        Private Const m_tableNAME As String = "Grab"

#Region "Data elements"
        ''' <summary>
        ''' One grave row. The public constructor gives a blank grave with status Frei, Reihe 0 and
        ''' a Grabruhe of 20. The Friend constructor fills it from a DataRow, and Save writes it
        ''' back keyed by ID.
        ''' </summary>
        Public Class Item
            Private _id As String
            Private _bezeichnung As String
            Private _grabNr As String
            Private _sektor As String
            Private _reihe As Integer
            Private _grabArtID As String
            Private _status As String
            Private _koordinateX As String
            Private _koordinateY As String
            Private _notizen As String
            Private _rectTopLeft As String
            Private _rectBottomRight As String
            Private _alteGrabNr As String
            Private _quadrant As String
            Private _bestelltBei As String
            Private _bestelltAm As String
            Private _mutiertAm As String
            Private _mutiertDurch As String

            'not relevant for Edit
            Private _grabdauer As Integer
            Private _istGemeinschaftsgrab As Boolean
            Private _grabArtName As String

            Public Property ID As String
                Get
                    Return _id
                End Get
                Set(value As String)
                    _id = value
                End Set
            End Property

            Public Property Bezeichnung As String
                Get
                    Return _bezeichnung
                End Get
                Set(value As String)
                    _bezeichnung = value
                End Set
            End Property

            Public Property GrabNr As String
                Get
                    Return _grabNr
                End Get
                Set(value As String)
                    _grabNr = value
                End Set
            End Property

            Public Property GrabartID As String
                Get
                    Return _grabArtID
                End Get
                Set(value As String)
                    _grabArtID = value
                End Set
            End Property

            ''' <summary>
            ''' Holds one of the Grab.Status codes as read. Save writes it upper-cased, so a
            ''' lower-case value set here is stored as its upper-case code.
            ''' </summary>
            Public Property Status As String
                Get
                    Return _status
                End Get
                Set(value As String)
                    _status = value
                End Set
            End Property

            Public Property Sektor As String
                Get
                    Return _sektor
                End Get
                Set(value As String)
                    _sektor = value
                End Set
            End Property

            Public Property Quadrant As String
                Get
                    Return _quadrant
                End Get
                Set(value As String)
                    _quadrant = value
                End Set
            End Property

            ''' <summary>
            ''' Integer in memory but checked as text on load: CollectData only takes the column
            ''' when Check.IsNumeric accepts it, otherwise the constructor's 0 remains.
            ''' </summary>
            Public Property Reihe As Integer
                Get
                    Return _reihe
                End Get
                Set(value As Integer)
                    _reihe = value
                End Set
            End Property

            Public Property Notizen As String
                Get
                    Return _notizen
                End Get
                Set(value As String)
                    _notizen = value
                End Set
            End Property

            Public Property AlteGrabNr As String
                Get
                    Return _alteGrabNr
                End Get
                Set(value As String)
                    _alteGrabNr = value
                End Set
            End Property

            Public Property BestelltBei As String
                Get
                    Return _bestelltBei
                End Get
                Set(value As String)
                    _bestelltBei = value
                End Set
            End Property

            Public Property BestelltAm As String
                Get
                    Return _bestelltAm
                End Get
                Set(value As String)
                    _bestelltAm = value
                End Set
            End Property

            ''' <summary>
            ''' Raw text of column KOORD1 as stored. MapX converts it to a map value, while
            ''' KoordinatenXY reads the same column directly from the database.
            ''' </summary>
            Public Property KoordinateX As String
                Get
                    Return _koordinateX
                End Get
                Set(value As String)
                    _koordinateX = value
                End Set
            End Property

            Public Property KoordinateY As String
                Get
                    Return _koordinateY
                End Get
                Set(value As String)
                    _koordinateY = value
                End Set
            End Property

            ''' <summary>
            ''' Default indexed property, so item(params) yields the X map value. AdjustMapXY
            ''' multiplies the numeric text by 1000 and subtracts 212000000; for example "212000.5"
            ''' gives 212000500 - 212000000 = 500. Non-numeric or empty text gives 0.
            ''' </summary>
            Default Public ReadOnly Property MapX(params As Mandant.CurrentParameter) As Long
                Get
                    Return AdjustMapXY(_koordinateX, params, False)
                End Get
            End Property
            ''' <summary>
            ''' Same conversion with the Y offset 648000000; for example "648001.25" gives 648001250
            ''' - 648000000 = 1250.
            ''' </summary>
            Public ReadOnly Property MapY(params As Mandant.CurrentParameter) As Long
                Get
                    Return AdjustMapXY(_koordinateY, params, True)
                End Get
            End Property

            ''' <summary>
            ''' Read-only here and not part of Save. The stored KODTOP and KODBOTTOM values are
            ''' changed through SetKoordinates and DeleteKoordinates.
            ''' </summary>
            Public ReadOnly Property RectTopLeft As String
                Get
                    Return _rectTopLeft
                End Get
            End Property

            Public ReadOnly Property RectBottomRight As String
                Get
                    Return _rectBottomRight
                End Get
            End Property

            ''' <summary>
            ''' Filled only when the item was built with includeGrabart True. Otherwise it stays
            ''' empty, Grabruhe stays 20 and IstGemeinschaftsgrab stays False.
            ''' </summary>
            Public ReadOnly Property GrabartName As String
                Get
                    Return _grabArtName
                End Get
            End Property

            Public ReadOnly Property Grabruhe As Integer
                Get
                    Return _grabdauer
                End Get
            End Property
            Public ReadOnly Property IstGemeinschaftsgrab As Boolean
                Get
                    Return _istGemeinschaftsgrab
                End Get
            End Property

            ''' <summary>
            ''' Loaded from MDATUM and BENUTZER but not sent by Save, so these only reflect the
            ''' values read from the row.
            ''' </summary>
            Public ReadOnly Property MutiertAm As String
                Get
                    Return _mutiertAm
                End Get
            End Property

            Public ReadOnly Property MutiertDurch As String
                Get
                    Return _mutiertDurch
                End Get
            End Property

            ''' <summary>
            ''' Every field gets a value, so an Item that was never loaded can still be saved. Save
            ''' calls Length on _id and ToUpper on _status, and both need non-Nothing strings.
            ''' </summary>
            Public Sub New()
                _id = ""
                _bezeichnung = ""
                _grabNr = ""
                _sektor = ""
                _reihe = 0
                _grabArtID = ""
                _status = Grab.Status.Frei
                _koordinateX = String.Empty
                _koordinateY = String.Empty
                _notizen = ""
                _rectTopLeft = ""
                _rectBottomRight = ""
                _alteGrabNr = ""
                _quadrant = ""
                _bestelltBei = ""
                _bestelltAm = ""
                _mutiertAm = ""
                _mutiertDurch = ""

                _grabdauer = 20
                _istGemeinschaftsgrab = False
                _grabArtName = ""
            End Sub

            ''' <summary>
            ''' Used by Items.Read. includeGrabart must match the flag the query was built with,
            ''' because the GRABART_BEZ, GRABRUHE and GEM columns exist only in the joined query.
            ''' </summary>
            Friend Sub New(dr As DataRow, includeGrabart As Boolean)
                Me.New()
                CollectData(dr, includeGrabart)
            End Sub

            ''' <summary>
            ''' Copies columns by their DefTbl names, passing each through Check.IsVar before
            ''' storing it. Numeric fields are only taken when their check passes, so a bad value
            ''' leaves the constructor default in place instead of failing the load.
            ''' </summary>
            Private Sub CollectData(dr As DataRow, includeGrabart As Boolean)
                _id = Check.IsVar(dr(DefTbl.ID))
                _bezeichnung = Check.IsVar(dr(DefTbl.BEZ))
                _grabNr = Check.IsVar(dr(DefTbl.GRABNR))
                _grabArtID = Check.IsVar(dr(DefTbl.GRABART))
                _sektor = Check.IsVar(dr(DefTbl.SEKTOR))
                _status = Check.IsVar(dr(DefTbl.STATUS))
                _notizen = Check.IsVar(dr(DefTbl.NOTIZ))
                _alteGrabNr = Check.IsVar(dr(DefTbl.GRABNR_ALT))
                _bestelltBei = Check.IsVar(dr(DefTbl.BESTELLTBEI))
                _bestelltAm = Check.IsVar(dr(DefTbl.BESTELLTAM))
                _koordinateX = Check.IsVar(dr(DefTbl.KOORDX))
                _koordinateY = Check.IsVar(dr(DefTbl.KOORDY))
                _rectTopLeft = Check.IsVar(dr(DefTbl.RECT_TopLeft))
                _rectBottomRight = Check.IsVar(dr(DefTbl.RECT_BottomRight))


                ' REIHE is read as text first so that an empty or non-numeric value can be tested
                ' before CInt, which would otherwise throw on it.
                Dim myValue As String = Check.IsVar(dr(DefTbl.REIHE))
                If Check.IsNumeric(myValue) = True Then
                    _reihe = CInt(myValue)
                End If

                _mutiertAm = Check.IsVar(dr(DefTbl.MDATUM))
                _mutiertDurch = Check.IsVar(dr(DefTbl.BENUTZER))

                ' These columns come from the MyInternCode join in Items.Read: BEZ as GRABART_BEZ,
                ' OPTION1 as GRABRUHE and OPTION2 as GEM.
                If includeGrabart = True Then
                    _grabArtName = Check.IsVar(dr("GRABART_BEZ"))
                    If Check.IsInteger(dr("GRABRUHE")) Then _grabdauer = CInt(dr("GRABRUHE"))
                    ' The comparison uses the upper-cased text, so both 'J' and 'j' mark a shared
                    ' grave. Any other value leaves the field False.
                    If Check.IsVar(dr("GEM")).ToUpper = "J" Then _istGemeinschaftsgrab = True

                End If
            End Sub

            ''' <summary>
            ''' Writes the thirteen core columns, index 0 to 12, then asks Db.RecIsAdded whether a
            ''' row with this ID already exists to choose between edit and add. The ID from
            ''' Db.GetNewID stays on the item, so a second Save call finds that row and edits it
            ''' instead of adding another. The string from RecEdit or RecAdd is returned unchanged.
            ''' </summary>
            Public Function Save(benutzerID As String, connectString As String) As String
                '_id=NUR für neue Grab
                If _id.Length = 0 Then _id = Db.GetNewID()

                '   strRowCriteria=NUR für bestäte DS
                Dim strRowCriteria(0) As String : strRowCriteria(0) = DefTbl.ID
                ' Row lookup is by ID alone; strRowCriteria and strRowCriteriaValue are parallel
                ' one-element arrays of column name and value.
                Dim strRowCriteriaValue(0) As String : strRowCriteriaValue(0) = _id

                '   strColumnBEZ=alle Kolonnen mit Ausname für MDatum und Benutzer
                Dim strColNames(12) As String
                Dim strColValues(12) As String
                strColNames(0) = DefTbl.ID : strColValues(0) = _id
                strColNames(1) = DefTbl.BEZ : strColValues(1) = _bezeichnung
                strColNames(2) = DefTbl.GRABNR : strColValues(2) = _grabNr
                strColNames(3) = DefTbl.GRABART : strColValues(3) = _grabArtID
                strColNames(4) = DefTbl.SEKTOR : strColValues(4) = _sektor
                strColNames(5) = DefTbl.REIHE : strColValues(5) = _reihe.ToString
                ' Status is written upper-cased, matching the single upper-case codes in
                ' Grab.Status that SetStatus and Neuzuteilung compare against.
                strColNames(6) = DefTbl.STATUS : strColValues(6) = _status.ToUpper
                strColNames(7) = DefTbl.NOTIZ : strColValues(7) = _notizen
                strColNames(8) = DefTbl.KOORDX : strColValues(8) = _koordinateX
                strColNames(9) = DefTbl.KOORDY : strColValues(9) = _koordinateY
                strColNames(10) = DefTbl.GRABNR_ALT : strColValues(10) = _alteGrabNr
                strColNames(11) = DefTbl.BESTELLTBEI : strColValues(11) = _bestelltBei
                strColNames(12) = DefTbl.BESTELLTAM : strColValues(12) = _bestelltAm

                Dim strRunMode As String = ""
                Dim blnRecIsAdded As Boolean = Db.RecIsAdded(m_tableNAME, strRowCriteria, strRowCriteriaValue, connectString, Nothing)
                If blnRecIsAdded = True Then
                    strRunMode = Db.RecEdit(m_tableNAME, strColNames, strColValues, strRowCriteria, strRowCriteriaValue, benutzerID, connectString, False)
                Else
                    strRunMode = Db.RecAdd(m_tableNAME, strColNames, strColValues, benutzerID, connectString, False)
                End If

                Return strRunMode
            End Function

        End Class

        ''' <summary>
        ''' Wraps an ItemsCollection. Read appends to it without clearing it first, so calling Read
        ''' twice on one instance holds the rows of both queries.
        ''' </summary>
        Public Class Items
            Private _items As ItemsCollection
            Public Property List As ItemsCollection
                Get
                    Return _items
                End Get
                Set(value As ItemsCollection)
                    _items = value
                End Set
            End Property

            Public Sub New()
                _items = New ItemsCollection
            End Sub

            ''' <summary>
            ''' filterExpression is inserted as raw SQL, so any literal in it must already be
            ''' escaped; the shared getters do this with SqlValue. Columns in the filter should
            ''' carry the table prefix, because with includeGrabart the joined MyInternCode also
            ''' exposes ID and BEZ. Without a sort expression, rows come ordered by Reihe and then
            ''' by grave number.
            ''' </summary>
            Public Sub Read(filterExpression As String, sortExpression As String, connectString As String, Optional includeGrabart As Boolean = False)
                If sortExpression.Length = 0 Then sortExpression = m_tableNAME + "." + DefTbl.REIHE + ", " + m_tableNAME + "." + DefTbl.GRABNR

                Dim strSQL As String = "Select " + m_tableNAME + ".*"   'NICHT Select * ..., um Konflikte mit Feldern in anderen Tabellen bei Abfragen zu vermeiden.
                If includeGrabart = True Then
                    strSQL += ", MyInternCode.OPTION1 As GRABRUHE, MyInternCode.OPTION2 As GEM, MyInternCode.BEZ As GRABART_BEZ"
                End If

                strSQL += " From " + m_tableNAME
                ' The join is written as a comma list plus WHERE, so it acts as an inner join.
                ' Graves whose GRABART has no MyInternCode row in group GRABART are left out when
                ' includeGrabart is True. The caller's filter is then joined with AND instead of
                ' opening its own WHERE.
                If includeGrabart = True Then
                    strSQL += ", MyInternCode"
                    strSQL += " WHERE (" + m_tableNAME + ".GRABART=MyInternCode.ID)"
                    strSQL += " AND MyInternCode.GRUPPE='GRABART'"
                    If filterExpression.Length <> 0 Then strSQL += " AND " + filterExpression
                Else
                    If filterExpression.Length <> 0 Then strSQL += " WHERE " + filterExpression
                End If
                strSQL += " Order By " + sortExpression


                Dim dt As DataTable = Db.GetDataTable(strSQL, connectString, Db.ConnectionType.Missing)
                ' A Nothing table leaves the list as it was; no message is raised or returned.
                If dt Is Nothing Then Exit Sub
                For Each dr As DataRow In dt.Rows
                    Dim newItem As New Grab.Item(dr, includeGrabart)
                    Me.List.Add(newItem)
                Next
            End Sub

        End Class

        ''' <summary>
        ''' Typed wrapper over CollectionBase. The indexer casts stored objects back to Grab.Item,
        ''' and Add is Friend, so the list is filled from inside the library, as Items.Read does.
        ''' </summary>
        Public Class ItemsCollection : Inherits CollectionBase

            Public Sub New()
                MyBase.New()
            End Sub

            Default Public Property Item(ByVal index As Integer) As Grab.Item
                Get
                    Return CType(List(index), Grab.Item)
                End Get
                Set(ByVal Value As Grab.Item)
                    List(index) = Value
                End Set
            End Property

            Friend Function Add(ByVal value As Grab.Item) As Integer
                Return (List.Add(value))
            End Function
        End Class

#End Region

        ''' <summary>
        ''' Doubles every single quote so that a value can sit inside '...' in SQL text; for example
        ''' A'1 becomes A''1. Nothing becomes an empty string.
        ''' </summary>
        Private Shared Function SqlValue(ByVal value As String) As String
            If value Is Nothing Then Return ""
            Return value.Replace("'", "''")
        End Function

        ''' <summary>
        ''' Maps a stored status code to its display word. An unknown or empty code gives an empty
        ''' string, and the match is case-sensitive, so 'f' does not map to Frei.
        ''' </summary>
        Public Shared ReadOnly Property StatusName(ByVal statusCode As String) As String
            Get
                Select Case statusCode
                    Case Status.Aufgehoben
                        Return "Aufgehoben"
                    Case Status.Besetzt
                        Return "Besetzt"
                    Case Status.Reserviert
                        Return "Reserviert"
                    Case Status.Frei
                        Return "Frei"
                    Case Else
                        Return ""
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Builds code and display-name pairs for selection lists in the fixed order Frei, Besetzt,
        ''' Reserviert, Aufgehoben. When requested, an entry with an empty code shown as '...' comes
        ''' first.
        ''' </summary>
        Public Shared Function StatusToList(ByVal includeEmptySelection As Boolean) As List(Of KeyValuePair(Of String, String))
            Dim completeList As New List(Of KeyValuePair(Of String, String))

            If includeEmptySelection = True Then completeList.Add(New KeyValuePair(Of String, String)("", "..."))
            completeList.Add(New KeyValuePair(Of String, String)(Status.Frei, StatusName(Status.Frei)))
            completeList.Add(New KeyValuePair(Of String, String)(Status.Besetzt, StatusName(Status.Besetzt)))
            completeList.Add(New KeyValuePair(Of String, String)(Status.Reserviert, StatusName(Status.Reserviert)))
            completeList.Add(New KeyValuePair(Of String, String)(Status.Aufgehoben, StatusName(Status.Aufgehoben)))
            Return completeList
        End Function

        ''' <summary>
        ''' Builds burial-type code and display-name pairs in the order Erde, Urne, Asche.
        ''' </summary>
        Public Shared Function Bestattungsarten() As List(Of KeyValuePair(Of String, String))
            Dim completeList As New List(Of KeyValuePair(Of String, String))

            completeList.Add(New KeyValuePair(Of String, String)(Bestattungsart.Erde, "Erdbestattung"))
            completeList.Add(New KeyValuePair(Of String, String)(Bestattungsart.Urne, "Urnenbestattung"))
            completeList.Add(New KeyValuePair(Of String, String)(Bestattungsart.Asche, "Aschenbeisetzung"))

            Return completeList
        End Function

        ''' <summary>
        ''' Produces the same three pairs, in the same order, as Bestattungsarten.
        ''' </summary>
        Public Shared Function BestattungsartenToList() As List(Of KeyValuePair(Of String, String))
            Dim completeList As New List(Of KeyValuePair(Of String, String))

            completeList.Add(New KeyValuePair(Of String, String)(Bestattungsart.Erde, "Erdbestattung"))
            completeList.Add(New KeyValuePair(Of String, String)(Bestattungsart.Urne, "Urnenbestattung"))
            completeList.Add(New KeyValuePair(Of String, String)(Bestattungsart.Asche, "Aschenbeisetzung"))

            Return completeList
        End Function

        ''' <summary>
        ''' Looks up OPTION1 of the grave type assigned to this grave number, the same value
        ''' Items.Read exposes as GRABRUHE. Returns 0 when the grave is unknown, when its type has
        ''' no MyInternCode row or when the value is not an integer; an Item falls back to 20
        ''' instead. If several graves share the number, the first returned row decides.
        ''' </summary>
        Public Shared Function GetGrabesruhe(grabNr As String, connectString As String) As Integer
            Dim retValue As Integer = 0

            Dim strSQL As String = "SELECT MyInternCode.OPTION1"
            strSQL += " FROM Grab"
            strSQL += " INNER JOIN MyInternCode ON (Grab.GRABART=MyInternCode.ID"
            strSQL += " AND MyInternCode.GRUPPE='GRABART')"
            strSQL += " WHERE Grab.GRABNR='" + SqlValue(grabNr) + "'"

            Dim result As ArrayList = Db.LoadDataArray(strSQL, connectString)
            If Not result Is Nothing Then
                If result.Count <> 0 Then
                    If Check.IsInteger(result(0)) = True Then retValue = CInt(result(0))
                End If
            End If
            Return retValue
        End Function

        ''' <summary>
        ''' Reads through Items.Read with includeGrabart True, so a grave whose type code has no
        ''' MyInternCode row yields Nothing, just as an unknown number does. If several graves share
        ''' the number, the first one in Reihe and grave-number order is returned.
        ''' </summary>
        Public Shared Function GetItemByGrabNr(pGrabNr As String, connectString As String) As Grab.Item
            Dim filterCriteria = m_tableNAME + "." + Grab.DefTbl.GRABNR + "='" + SqlValue(pGrabNr) + "'"

            Dim grabs As New Grab.Items
            grabs.Read(filterCriteria, "", connectString, True)

            If grabs IsNot Nothing Then
                If grabs.List.Count <> 0 Then Return grabs.List(0)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Same lookup keyed on ID. Returns Nothing when no joined row matches.
        ''' </summary>
        Public Shared Function GetItemById(pGrabID As String, connectString As String) As Grab.Item
            Dim filterCriteria = m_tableNAME + "." + Grab.DefTbl.ID + "='" + SqlValue(pGrabID) + "'"

            Dim grabs As New Grab.Items
            grabs.Read(filterCriteria, "", connectString, True)

            If grabs IsNot Nothing Then
                If grabs.List.Count <> 0 Then Return grabs.List(0)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Resolves the grave number to an ID first. ID returns an empty string unless exactly one
        ''' row has that number, so both an unknown and a duplicated number end with this message.
        ''' KODTOP is always written, even with an empty value, while KODBOTTOM is only written when
        ''' a value is given and otherwise keeps its stored value.
        ''' </summary>
        Public Shared Function SetKoordinates(grabNr As String, PointTopLeft As String, PointBottomRight As String, connectString As String) As String
            Dim grabID As String = ID(grabNr, connectString)
            If grabID.Length = 0 Then Return "Grab ID konnte nicht ermittelt werden."

            Dim strSQL As String = "Update " + m_tableNAME
            strSQL += " Set " + Grab.DefTbl.RECT_TopLeft + "='" + SqlValue(PointTopLeft) + "'"
            If PointBottomRight.Length <> 0 Then strSQL += " , " + Grab.DefTbl.RECT_BottomRight + "='" + SqlValue(PointBottomRight) + "'"
            strSQL += " Where ID='" + SqlValue(grabID) + "'"

            Dim dbsError As String = Db.DbsExecuteNoneQuery(strSQL, connectString)
            Return dbsError
        End Function

        ''' <summary>
        ''' The extra condition leaves a grave whose current status is Besetzt unchanged; the
        ''' statement then matches no row. Neuzuteilung frees a previous grave with its own UPDATE,
        ''' which has no such condition.
        ''' </summary>
        Public Shared Function SetStatus(pGrabID As String, pStatus As String, connectString As String) As String
            Dim strSQL As String = "Update " + m_tableNAME
            strSQL += " Set " + Grab.DefTbl.STATUS + "='" + SqlValue(pStatus) + "'"
            strSQL += " Where ID='" + SqlValue(pGrabID) + "'"
            strSQL += " And " + Grab.DefTbl.STATUS + "<>'" + Grab.Status.Besetzt + "'"


            Dim dbsError As String = Db.DbsExecuteNoneQuery(strSQL, connectString)
            Return dbsError
        End Function

        ''' <summary>
        ''' Clears the rectangle by writing '-' into both columns instead of emptying them, so
        ''' GetKoordinates then returns '-' for each.
        ''' </summary>
        Public Shared Function DeleteKoordinates(grabNr As String, connectString As String) As String
            Dim grabID As String = ID(grabNr, connectString)
            If grabID.Length = 0 Then Return "Grab ID konnte nicht ermittelt werden."

            Dim strSQL As String = "Update " + m_tableNAME
            strSQL += " Set " + Grab.DefTbl.RECT_TopLeft + "='-'"
            strSQL += " , " + Grab.DefTbl.RECT_BottomRight + "='-'"
            strSQL += " Where ID='" + SqlValue(grabID) + "'"

            Dim dbsError As String = Db.DbsExecuteNoneQuery(strSQL, connectString)
            Return dbsError
        End Function

        ''' <summary>
        ''' Returns the two stored rectangle strings as top-left and bottom-right. Both stay empty
        ''' when the number does not resolve to exactly one ID or when the row is not found.
        ''' </summary>
        Public Shared Function GetKoordinates(grabNr As String, connectString As String) As String()
            Dim result(1) As String
            result(0) = "" : result(1) = ""

            Dim grabID As String = ID(grabNr, connectString)
            If grabID.Length <> 0 Then
                Dim strSQL As String = "Select " + Grab.DefTbl.RECT_TopLeft + ", " + Grab.DefTbl.RECT_BottomRight + " From " + m_tableNAME
                strSQL += " Where ID='" + SqlValue(grabID) + "'"
                Dim dr As DataRow = Db.GetDataRow(strSQL, connectString, Db.ConnectionType.Missing)
                If dr IsNot Nothing Then
                    result(0) = Check.IsVar(dr(Grab.DefTbl.RECT_TopLeft))
                    result(1) = Check.IsVar(dr(Grab.DefTbl.RECT_BottomRight))
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Result layout: 0 is min X, 1 is max X, 2 is min Y, 3 is max Y, all in map units from
        ''' AdjustMapXY. A slot stays 0 when nothing was read. Min and max are the first and last
        ''' rows of an ascending sort on that column within the sector; graves without a coordinate
        ''' are left out.
        ''' </summary>
        Public Shared Function GetKoordinatesMinMax(pSektionID As String, params As Mandant.CurrentParameter, connectString As String) As Long()
            Dim result(3) As Long : result(0) = 0 : result(1) = 0 : result(2) = 0 : result(3) = 0
            Dim coordFieldsANDS As String() = {Grab.DefTbl.KOORDX, Grab.DefTbl.KOORDY}

            ' One query per axis: pass 0 reads KOORD1 for X and pass 1 reads KOORD2 for Y, and the
            ' same index i picks which result slots are filled.
            For i As Integer = 0 To coordFieldsANDS.Length - 1
                Dim strSQL As String = "Select " + coordFieldsANDS(i) + " From " + m_tableNAME
                strSQL += " Where " + Grab.DefTbl.SEKTOR + "='" + SqlValue(pSektionID) + "'"
                ' Empty and placeholder values are excluded in SQL so they cannot become the
                ' minimum. Numeric checks come later in AdjustMapXY, where any other non-numeric
                ' text turns into 0.
                strSQL += " And " + coordFieldsANDS(i) + " Not In ('', '-', '--')"
                strSQL += " Order By " + coordFieldsANDS(i) + " Asc"
                Dim dq As ArrayList = Db.LoadDataArray(strSQL, connectString)
                If dq IsNot Nothing AndAlso dq.Count <> 0 Then
                    Dim fieldValueMin As String = Check.IsVar(dq(0))
                    ' For example, X values '212000.2' and '212000.9' in the sector give result(0)
                    ' = 200 and result(1) = 900.
                    Dim fieldValueMax As String = Check.IsVar(dq(dq.Count - 1))

                    If i = 0 Then
                        'X-Achse
                        result(0) = AdjustMapXY(fieldValueMin, params, False)
                        result(1) = AdjustMapXY(fieldValueMax, params, False)
                    Else
                        'Y-Achse
                        result(2) = AdjustMapXY(fieldValueMin, params, True)
                        result(3) = AdjustMapXY(fieldValueMax, params, True)
                    End If
                End If
            Next

            Return result
        End Function
        ''' <summary>
        ''' Turns coordinate text into a whole map value: parse as Double, multiply by 1000,
        ''' subtract the axis offset and round with CLng. Non-numeric input, including empty text,
        ''' gives 0, the same result as a coordinate lying exactly on the offset.
        ''' </summary>
        Private Shared Function AdjustMapXY(pValue As String, params As Mandant.CurrentParameter, valueIsAchseY As Boolean) As Long
            Const Defaultx As Long = 212000000
            Const Defaulty As Long = 648000000
            Dim retValue As Long = 0
            If Check.IsNumeric(pValue) Then
                If valueIsAchseY Then
                    retValue = CLng((CDbl(pValue) * 1000) - Defaulty)
                Else
                    retValue = CLng((CDbl(pValue) * 1000) - Defaultx)
                End If
            End If

            Return retValue
        End Function

        ''' <summary>
        ''' Reads KOORD1 and KOORD2 for one grave ID and returns them as whole numbers via CLng,
        ''' without the x1000 scaling and offset that MapX and MapY apply. Returns Nothing for an
        ''' empty ID, for a missing row, or when either value is empty or non-numeric. The SELECT
        ''' names the columns literally, so they must stay equal to DefTbl.KOORDX and KOORDY.
        ''' </summary>
        Public Shared ReadOnly Property KoordinatenXY(grabID As String, connectString As String) As Long()
            Get
                If grabID.Length = 0 Then Return Nothing

                Dim result(1) As Long
                Dim success As Boolean = False

                Dim strSQL As String = "Select KOORD1,KOORD2"
                strSQL += " From " + m_tableNAME
                strSQL += " Where ID='" + SqlValue(grabID) + "'"

                Dim dr As DataRow = Db.GetDataRow(strSQL, connectString, Db.ConnectionType.Missing)
                If dr IsNot Nothing Then
                    Dim xValue As String = Check.IsVar(dr(DefTbl.KOORDX))
                    Dim yValue As String = Check.IsVar(dr(DefTbl.KOORDY))
                    If xValue.Length <> 0 And yValue.Length <> 0 Then
                        If Check.IsNumeric(xValue) And Check.IsNumeric(yValue) Then
                            success = True
                            ' CLng rounds fractional text to the nearest whole number, with ties
                            ' going to the even one, so '12.5' becomes 12 and '13.5' becomes 14.
                            result(0) = CLng(xValue)
                            result(1) = CLng(yValue)
                        End If
                    End If
                End If

                If success = True Then Return result
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' True when at least one row has this grave number and an LC other than 'J'. Rows marked
        ''' 'J' do not count, and in SQL a NULL LC also fails the &lt;&gt; test. Rename uses this to
        ''' reject a new number that is already taken.
        ''' </summary>
        Public Shared ReadOnly Property IsExisting(ByVal grabNr As String, ByVal connectString As String) As Boolean
            Get
                Dim strSQL As String = "Select LC From " + m_tableNAME
                strSQL += " Where GRABNR='" + SqlValue(grabNr) + "'"
                strSQL += " And LC<>'J'"

                Dim result As ArrayList = Db.LoadDataArray(strSQL, connectString)
                If Not result Is Nothing Then
                    If result.Count <> 0 Then
                        Return True
                    End If
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Stored status code of one grave by ID, or an empty string when the ID does not match
        ''' exactly one row.
        ''' </summary>
        Public Shared ReadOnly Property CurrentStatus(ByVal itemID As String, ByVal connectString As String) As String
            Get
                Return GetValue(DefTbl.STATUS, itemID, connectString)
            End Get
        End Property

        Public Shared ReadOnly Property GrabNr(ByVal itemID As String, ByVal connectString As String) As String
            Get
                Return GetValue(DefTbl.GRABNR, itemID, connectString)
            End Get
        End Property

        ''' <summary>
        ''' Reads one column for one ID. The column name goes into the SQL unescaped, and the
        ''' callers here pass only DefTbl constants. A value is taken only when exactly one row
        ''' comes back; zero or several rows give an empty string.
        ''' </summary>
        Private Shared Function GetValue(ByVal strColumnBEZ As String, ByVal itemID As String, ByVal connectString As String) As String
            Dim retValue As String = ""
            Dim strSQL As String = "Select " + strColumnBEZ + " From " + m_tableNAME
            strSQL += " Where " + DefTbl.ID + "='" + SqlValue(itemID) + "'"
            Dim result As ArrayList = Db.LoadDataArray(strSQL, connectString)
            If Not result Is Nothing Then
                If result.Count = 1 Then retValue = Check.IsVar(result(0))
            End If
            Return retValue
        End Function

        ''' <summary>
        ''' Resolves a grave number to its ID, returning an empty string unless exactly one row has
        ''' that number. SetKoordinates, DeleteKoordinates and GetKoordinates treat that empty
        ''' result as not found.
        ''' </summary>
        Public Shared Function ID(ByVal strGrabNr As String, ByVal connectString As String) As String
            Dim retValue As String = ""
            Dim strSQL As String = "Select " + DefTbl.ID + " From " + m_tableNAME
            strSQL += " Where " + DefTbl.GRABNR + "='" + SqlValue(strGrabNr) + "'"
            Dim result As ArrayList = Db.LoadDataArray(strSQL, connectString)
            If Not result Is Nothing Then
                If result.Count = 1 Then retValue = Check.IsVar(result(0))
            End If
            Return retValue
        End Function

        ''' <summary>
        ''' Returns a two-slot array: slot 0 holds a user message and slot 1 the database error
        ''' text, and both are empty on success. Steps run in order: resolve the grave number,
        ''' refuse if active references exist, remove dependent rows via BearbeiteFolgeTabellen,
        ''' then delete the Grab row. A failure in the last step is reported after the dependent-row
        ''' statements have already been executed.
        ''' </summary>
        Public Shared Function Delete(ByVal itemID As String, ByVal connectString As String) As String()
            Dim retValue(1) As String : retValue(0) = "" : retValue(1) = ""
            If itemID.Length = 0 Then
                retValue(0) = "ID Grab nicht definiert."
                Return retValue
            End If
            '--Prüfe, ob Grab referenziert wird
            Dim grabNr As String = Grab.GrabNr(itemID, connectString)
            If grabNr.Length = 0 Then
                retValue(0) = "Grab-Nr. konnte nicht ermittelt werden."
                Return retValue
            End If


            ' This check refuses any PendenzAdr reference whose LC is not 'J'. The PendenzAdr
            ' delete that follows therefore only meets rows this check did not count, such as
            ' those marked 'J'. GrabKonzession rows are removed by grave ID regardless.
            If HasReferenzItems(itemID, grabNr, connectString) Then
                retValue(0) = "Bei Grab " + grabNr + " sind Referenzen vorhanden. Satz kann nicht entfernt werden."
                Return retValue
            End If

            Dim dbsError As String = BearbeiteFolgeTabellen(KindOfEdit.Delete, grabNr, "", connectString, itemID)
            If dbsError.Length <> 0 Then
                If dbsError.Length <> 0 Then
                    retValue(0) = "Datenbank konnte nicht aktualisiert werden."
                    retValue(1) = dbsError
                End If
                Return retValue
            End If

            '--Lösche in Grab-Stammdaten
            Dim NrOfSearchCriteriaFields As Integer = 1
            ' RecDel takes parallel arrays of criterion names and values; here there is one pair,
            ' ID = itemID.
            Dim ColNames(NrOfSearchCriteriaFields - 1) As String : ColNames(0) = DefTbl.ID
            Dim ColValues(NrOfSearchCriteriaFields - 1) As String : ColValues(0) = itemID
            dbsError = Db.RecDel(m_tableNAME, ColNames, ColValues, connectString)
            If dbsError.Length <> 0 Then
                retValue(0) = "Grab konnte in der Datenbank nicht gelöscht werden."
                retValue(1) = dbsError
            End If
            Return retValue
        End Function

        ''' <summary>
        ''' Changes a grave's number while keeping its ID. Old and new number must both be given,
        ''' and the new one must not belong to an active row. PendenzAdr references for both area
        ''' and type pairs switch to the new number before the Grab row is updated. GrabKonzession
        ''' is left alone because it refers to the grave by ID, which does not change.
        ''' </summary>
        Public Shared Function Rename(ByVal pItemID As String, ByVal newValueGrabNr As String, ByVal oldValueGrabNr As String, ByVal connectString As String) As String()
            Dim retValue(1) As String : retValue(0) = "" : retValue(1) = ""
            If pItemID.Length = 0 Then
                retValue(0) = "Grab ID nicht definiert."
                Return retValue
            End If
            If oldValueGrabNr.Length = 0 Then
                retValue(0) = "Grab-Nr. bisher nicht definiert."
                Return retValue
            End If
            If newValueGrabNr.Length = 0 Then
                retValue(0) = "Grab-Nr. neu nicht definiert."
                Return retValue
            End If
            '--Prüfe, ob neue Grab-Nr. bereits existiert
            If IsExisting(newValueGrabNr, connectString) = True Then
                retValue(0) = "Grab " + newValueGrabNr + " besteht bereits."
                retValue(0) += " Satz kann nicht auf einen bereits bestehenden Datensatz umgeteilt werden."
                Return retValue
            End If

            '--Update Tabellen in Referenzliste mit Grab-Nr.
            Dim dbsError As String = BearbeiteFolgeTabellen(KindOfEdit.Umteilen, oldValueGrabNr, newValueGrabNr, connectString)
            If dbsError.Length <> 0 Then
                retValue(0) = "Rename: Datenbank konnte nicht aktualisiert werden."
                retValue(1) = dbsError
                Return retValue
            End If

            '--Update/Editiere Grab-Nr. in Grabdateien
            Dim strSQL As String = "Update " + m_tableNAME
            ' If this update fails, the PendenzAdr rows already carry the new number; the message
            ' in slot 0 tells which step failed.
            strSQL += " Set " + DefTbl.GRABNR + "='" + SqlValue(newValueGrabNr) + "'"
            strSQL += " Where " + DefTbl.ID + "='" + SqlValue(pItemID) + "'"
            dbsError = Db.DbsExecuteNoneQuery(strSQL, connectString)
            If dbsError.Length <> 0 Then
                retValue(0) = "Rename: Grab-Nr. konnte in der Tabelle Grab nicht aktualisiert werden."
                retValue(1) = dbsError
                Return retValue
            End If
            Return retValue
        End Function

        ''' <summary>
        ''' Moves one buried person of one case from the grave currently linked to them to another
        ''' grave. It finds the current grave through PendenzAdr and rewrites the reference rows for
        ''' that person and case. It then marks the old grave Frei with BEZ '-', and marks the new
        ''' grave Besetzt, carrying over the old BEZ and noting the old number in NOTIZ. Returns the
        ''' same two-slot message and error array as Delete and Rename.
        ''' </summary>
        Public Shared Function Neuzuteilung(pFallID As String, pFallZNR As String, pAdressID As String, pGrabIdNeu As String, pGrabNrNeu As String, connectString As String) As String()
            Dim retValue(1) As String : retValue(0) = "" : retValue(1) = ""
            Dim strSQL As String
            ' Only the FR area is searched for the current grave; TO links are not used to find
            ' it.
            Dim bereich As String = "FR"
            If pFallID.Length = 0 Then
                retValue(0) = "Dossier ID nicht definiert."
                Return retValue
            End If
            If pFallZNR.Length = 0 Then
                retValue(0) = "Dossier ZNR nicht definiert."
                Return retValue
            End If
            If pAdressID.Length = 0 Then
                retValue(0) = "Kontakt ID (Bestattete Person) nicht definiert."
                Return retValue
            End If

            '-- Lese: ID und Grabnummer des bisher zugeteilten Grabes
            Dim grabIdAlt As String = ""
            Dim grabNrAlt As String = ""
            Dim grabBez As String = ""
            Dim pendenzAdrTable As String = "PendenzAdr"
            Dim GrabTable As String = "Pendenz"
            Dim grabLeerTable As String = m_tableNAME
            ' The join links PendenzAdr to the table named by GrabTable on area, case ID and ZNR,
            ' then to Grab by matching OBJEKT_ID against GRABNR. Only active TYP G rows for this
            ' address count. Only Grab columns are selected, so dr("ID") is the old grave's ID.
            strSQL = " SELECT " + grabLeerTable + ".ID"
            strSQL += ", " + grabLeerTable + ".GRABNR"
            strSQL += ", " + grabLeerTable + ".BEZ"
            strSQL += " FROM (" + pendenzAdrTable
            strSQL += " INNER JOIN " + GrabTable
            strSQL += " ON (" + pendenzAdrTable + ".BEREICH=" + GrabTable + ".BEREICH)"
            strSQL += " And (" + pendenzAdrTable + ".FALLID=" + GrabTable + ".ID)"
            strSQL += " And (" + pendenzAdrTable + ".ZNR=" + GrabTable + ".ZNR))"
            strSQL += " INNER JOIN " + grabLeerTable
            strSQL += " ON (" + pendenzAdrTable + ".OBJEKT_ID=" + grabLeerTable + ".GRABNR)"
            strSQL += " WHERE " + pendenzAdrTable + ".BEREICH='" + bereich + "'"
            strSQL += " And " + pendenzAdrTable + ".FALLID='" + SqlValue(pFallID) + "'"
            strSQL += " And " + pendenzAdrTable + ".ZNR='" + SqlValue(pFallZNR) + "'"
            strSQL += " And " + pendenzAdrTable + ".TYP='" + "G" + "'"
            strSQL += " And " + pendenzAdrTable + ".ID='" + SqlValue(pAdressID) + "'"
            strSQL += " And " + pendenzAdrTable + ".LC<>'" + "J" + "'"

            Dim dr As DataRow = Db.GetDataRow(strSQL, connectString, Db.ConnectionType.Missing)
            If dr IsNot Nothing Then
                grabIdAlt = Check.IsVar(dr("ID"))
                grabNrAlt = Check.IsVar(dr("GRABNR"))
                grabBez = Check.IsVar(dr("BEZ"))
            End If
            ' No row, or a row without an ID, stops the action before anything is written.
            If grabIdAlt.Length = 0 Then
                retValue(0) = "Daten zu bisherigem Grab " + grabNrAlt + " konnten nicht korrekt gelesen werden. Aktion abgebrochen."
                Return retValue
            End If


            Dim dbsError As String = ""
            '-- Update Referenzen: PendenzAdr und GrabKonzession
            Dim grabIdNeu As String = pGrabIdNeu
            Dim grabNrNeu As String = pGrabNrNeu
            ' For Zuteilung the PendenzAdr update is limited to this address. GrabKonzession rows
            ' move from the old to the new grave ID only for this case ID and ZNR. An empty new
            ' grave ID is caught there and returned as an error.
            dbsError = BearbeiteFolgeTabellen(KindOfEdit.Zuteilung, grabNrAlt, grabNrNeu, connectString, grabIdAlt, grabIdNeu, pAdressID, pFallID, pFallZNR)
            If dbsError.Length <> 0 Then
                retValue(0) = "Zuteilung: Datenbank konnte nicht aktualisiert werden."
                retValue(1) = dbsError
                Return retValue
            End If

            ' Parallel arrays: index 0 describes the old grave and index 1 the new one, so each
            ' pass of the loop below updates one grave.
            Dim aryGrabID() As String = {grabIdAlt, grabIdNeu}
            Dim aryGrabNr() As String = {grabNrAlt, grabNrNeu}
            Dim aryGrabStatusNew() As String = {Grab.Status.Frei, Grab.Status.Besetzt}
            Dim aryGrabBez() As String = {"-", grabBez}

            '--Update table: Grab
            Dim zi As Integer
            For zi = 0 To aryGrabStatusNew.Length - 1
                strSQL = "UPDATE " + m_tableNAME
                strSQL += " SET " + DefTbl.STATUS + "='" + aryGrabStatusNew(zi) + "'"
                strSQL += ", " + DefTbl.BEZ + "='" + SqlValue(aryGrabBez(zi)) + "'"
                ' Only the new grave gets a note, for example 'Bisher Grab-Nr. 12' when the old
                ' number was 12. The old grave's NOTIZ keeps its value.
                If zi = 1 Then strSQL += ", " + DefTbl.NOTIZ + "='" + "Bisher Grab-Nr. " + SqlValue(grabNrAlt) + "'"
                strSQL += " WHERE " + DefTbl.ID + "='" + SqlValue(aryGrabID(zi)) + "'"
                ' If the old grave's update fails, the loop stops before the new grave is marked
                ' Besetzt. The reference statements above have already been executed either way.
                dbsError = Db.DbsExecuteNoneQuery(strSQL, connectString)
                If dbsError.Length <> 0 Then
                    retValue(0) = "Zuteilung: Stammdaten zu Grab-Nr. " + aryGrabNr(zi) + " konnten nicht aktualisiert werden."
                    retValue(1) = dbsError
                    Exit For
                End If
            Next
            Return retValue
        End Function

        ''' <summary>
        ''' Checks PendenzAdr for active rows pointing at this grave number, pairing area FR with
        ''' type G and area TO with type S by index. Returns on the first hit. When the PendenzAdr
        ''' table does not exist, no reference is assumed.
        ''' </summary>
        Private Shared Function HasReferenzItems(pItemID As String, pGrabNr As String, connectString As String) As Boolean
            Dim aryBereich() As String = {"FR", "TO"}
            Dim aryTYP() As String = {"G", "S"}

            If Db.TableExists("PendenzAdr", connectString, Nothing) = True Then
                For i As Integer = 0 To aryBereich.Length - 1
                    Dim strSQL As String = "Select LC From PendenzAdr"
                    strSQL += " Where OBJEKT_ID='" + SqlValue(pGrabNr) + "'"
                    strSQL += " And BEREICH='" + aryBereich(i) + "'"
                    strSQL += " And TYP='" + aryTYP(i) + "'"
                    strSQL += " And LC<>'J'"
                    Dim result As ArrayList = Db.LoadDataArray(strSQL, connectString)
                    If Not result Is Nothing Then
                        If result.Count <> 0 Then Return True
                    End If
                Next
            End If

            Return False
        End Function


        ''' <summary>
        ''' Selects what BearbeiteFolgeTabellen does. Delete removes references, Umteilen renames
        ''' them to a new grave number, and Zuteilung moves one person's references and the case's
        ''' concession rows to another grave.
        ''' </summary>
        Private Enum KindOfEdit
            Delete
            Umteilen
            Zuteilung
        End Enum

        ''' <summary>
        ''' Validates the arguments each mode needs (Umteilen has no checks here), then processes
        ''' PendenzAdr for the two area and type pairs, and finally GrabKonzession. It returns at
        ''' the first database error without running the remaining statements. Otherwise it returns
        ''' an empty string.
        ''' </summary>
        Private Shared Function BearbeiteFolgeTabellen(ByVal pEditRequest As KindOfEdit, ByVal pGrabNrAlt As String, ByVal pGrabNrNeu As String, ByVal connectString As String, Optional pGrabIdAlt As String = "", Optional pGrabIdNeu As String = "", Optional pAdressID As String = "", Optional pFallID As String = "", Optional pFallZNR As String = "") As String
            If pEditRequest = KindOfEdit.Delete Then
                If pGrabIdAlt.Length = 0 Then Return "ID Grab nicht definiert."
            ElseIf pEditRequest = KindOfEdit.Zuteilung Then
                If pAdressID.Length = 0 Then Return "ID Kontakt nicht definiert."
                If pGrabIdAlt.Length = 0 Or pGrabIdNeu.Length = 0 Then Return "ID Grab nicht definiert."
                If pFallID.Length = 0 Or pFallZNR.Length = 0 Then Return "ID Dossier nicht definiert."
            End If

            '--Update Tabellen in Referenzliste mit Grab-Nr.
            Dim aryBereich() As String = {"FR", "TO"}
            Dim aryTYP() As String = {"G", "S"}

            If Db.TableExists("PendenzAdr", connectString, Nothing) = True Then
                For i As Integer = 0 To aryBereich.Length - 1
                    Dim strSQL As String
                    ' Delete removes the links for the grave number. The other modes switch
                    ' OBJEKT_ID from the old to the new number, and Zuteilung narrows this to one
                    ' address.
                    If pEditRequest = KindOfEdit.Delete Then
                        strSQL = "DELETE FROM PendenzAdr"
                        strSQL += " WHERE OBJEKT_ID='" + SqlValue(pGrabNrAlt) + "'"
                        strSQL += " And BEREICH='" + aryBereich(i) + "'"
                        strSQL += " And TYP='" + aryTYP(i) + "'"
                    Else
                        strSQL = "UPDATE PendenzAdr"
                        strSQL += " SET OBJEKT_ID='" + SqlValue(pGrabNrNeu) + "'"
                        strSQL += " WHERE OBJEKT_ID='" + SqlValue(pGrabNrAlt) + "'"
                        strSQL += " And BEREICH='" + aryBereich(i) + "'"
                        strSQL += " And TYP='" + aryTYP(i) + "'"
                        If pEditRequest = KindOfEdit.Zuteilung Then
                            strSQL += " And ID='" + SqlValue(pAdressID) + "'"
                        End If
                    End If

                    Dim dbsError As String = Db.DbsExecuteNoneQuery(strSQL, connectString)
                    If dbsError.Length <> 0 Then
                        Return dbsError
                    End If
                Next
            End If

            ' GrabKonzession refers to the grave by ID. Delete removes all its rows for the old
            ' ID, Zuteilung moves only those of the given case to the new ID, and Umteilen leaves
            ' it unchanged since the ID stays the same.
            If pEditRequest = KindOfEdit.Delete Then
                '--Delete GrabKonzession-Tabelle
                Dim strSQL As String = "DELETE FROM GrabKonzession"
                strSQL += " WHERE GRAB_ID='" + SqlValue(pGrabIdAlt) + "'"

                Dim dbsError As String = Db.DbsExecuteNoneQuery(strSQL, connectString)
                If dbsError.Length <> 0 Then
                    Return dbsError
                End If

            ElseIf pEditRequest = KindOfEdit.Zuteilung Then
                '--Update GrabKonzession-Tabelle
                Dim strSQL As String = "UPDATE GrabKonzession"
                strSQL += " SET GRAB_ID='" + SqlValue(pGrabIdNeu) + "'"
                strSQL += " WHERE GRAB_ID='" + SqlValue(pGrabIdAlt) + "'"
                strSQL += " And FALLID='" + SqlValue(pFallID) + "'"
                strSQL += " And ZNR='" + SqlValue(pFallZNR) + "'"
                Dim dbsError As String = Db.DbsExecuteNoneQuery(strSQL, connectString)
                If dbsError.Length <> 0 Then
                    Return dbsError
                End If
            End If

            Return ""   'succeeded
        End Function

        ''' <summary>
        ''' Single-letter status codes as stored in column STATUS; StatusName and StatusToList
        ''' supply their display names.
        ''' </summary>
        Public Structure Status
            Dim dummy As String
            Public Const Frei As String = "F"
            Public Const Besetzt As String = "B"
            Public Const Reserviert As String = "R"
            Public Const Aufgehoben As String = "A"
        End Structure

        ''' <summary>
        ''' Burial type codes used as keys in Bestattungsarten and BestattungsartenToList.
        ''' </summary>
        Public Structure Bestattungsart
            Dim dummy As String
            Public Const Urne As String = "U"
            Public Const Erde As String = "E"
            Public Const Asche As String = "A"
        End Structure


        ''' <summary>
        ''' Column names of the Grab table, several of which differ from the constant names.
        ''' GRABNR_ALT is GRABNRALT, KOORDX and KOORDY are KOORD1 and KOORD2, and RECT_TopLeft and
        ''' RECT_BottomRight are KODTOP and KODBOTTOM. Some SQL in this class spells GRABNR, ID and
        ''' KOORD1,KOORD2 literally, so renaming a column means updating those strings too.
        ''' </summary>
        Public Structure DefTbl
            Private Dummy As String

            Public Const ID As String = "ID"
            Public Const BEZ As String = "BEZ"
            Public Const GRABNR As String = "GRABNR"
            Public Const GRABART As String = "GRABART"
            Public Const SEKTOR As String = "SEKTOR"
            Public Const REIHE As String = "REIHE"
            Public Const STATUS As String = "STATUS"
            Public Const NOTIZ As String = "NOTIZ"
            Public Const GRABNR_ALT As String = "GRABNRALT"
            Public Const BESTELLTBEI As String = "BESTELLTBEI"
            Public Const BESTELLTAM As String = "BESTELLTAM"

            'Not core-relevant:

            Public Const QUADRANT As String = "QUADRANT"
            Public Const KOORDX As String = "KOORD1"
            Public Const KOORDY As String = "KOORD2"

            Public Const RECT_TopLeft As String = "KODTOP"
            Public Const RECT_BottomRight As String = "KODBOTTOM"

            Public Const AREAID As String = "AREAID"

            ''' <summary>
            ''' BENUTZER and MDATUM are read into MutiertDurch and MutiertAm but are left out of
            ''' Save's column list.
            ''' </summary>
            Public Const BENUTZER As String = "BENUTZER"
            Public Const MDATUM As String = "MDATUM"
        End Structure

    End Class

End Namespace
