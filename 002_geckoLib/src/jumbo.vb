Imports System.Data
Imports gecko.runtime

''' <summary>
''' Groups the Jumbo table's column names, a record class, a loader, a typed list and shared delete
''' helpers. Every database call goes through DataLayer with the shared provider type pt.
''' </summary>
Public Class Jumbo

    ''' <summary>
    ''' Column names of the Jumbo table, used by Save as key and column lists. CollectData and the
    ''' Delete helpers spell the same names as literals, so renaming a column means changing both
    ''' places.
    ''' </summary>
    Public Structure DefTbl
        ''' <summary>
        ''' Unused instance field: a Visual Basic structure must declare at least one instance
        ''' member, and constants alone do not count.
        ''' </summary>
        Private Dummy As String
        Public Const ID As String = "ID"
        Public Const USER_ID As String = "USER_ID"
        Public Const DATUM As String = "DATUM"
        Public Const GRUPPE_ID As String = "GRUPPE_ID"
        Public Const BLOCK As String = "BLOCK"
        Public Const VON As String = "VON"
        Public Const BIS As String = "BIS"
        Public Const NOTIZ As String = "NOTIZ"
        Public Const DATSORT As String = "DATSORT"     'für die sortierung nach dem Datum
        Public Const JAHR As String = "JAHR"           'Jahr zu Datum
        Public Const MONAT As String = "MONAT"         'Monatszahl zu Datum
        Public Const OLENTRYID As String = "OLENTRYID" 'Nummer des Termins im MS-Outlook
        Public Const SERIEID As String = "SERIEID"     'Serie zu mehreren Outlook-Terminen
        Public Const MDATUM As String = "MDATUM"          'Zeitstempel wann hinzugefügt/geändert
        Public Const BENUTZER As String = "BENUTZER"    'Benutzerkennzeichen des letzten Änderers
    End Structure

    'Mögliche Spalteninhalte für den Bereich "Gruppen" (Gruppenliste) 
    Public Structure GruppenCd
        ''' <summary>
        ''' Unused instance field, needed because a Visual Basic structure must declare at least one
        ''' instance member.
        ''' </summary>
        Dim dummy As String
        ''' <summary>
        ''' Same text as the GRUPPE_ID value that the three-key Delete overload matches on.
        ''' </summary>
        Public Const Veranstaltung As String = "Event"
    End Structure


#Region "Variables"

    ''' <summary>
    ''' Save and the Delete helpers use this name, but Read and GetID_ByEntryID write "Jumbo"
    ''' directly into their SQL, so a table rename must change both.
    ''' </summary>
    Private Const cTableName As String = "Jumbo"
    ''' <summary>
    ''' The integer is converted to the ProviderType enum and passed unchanged to every DataLayer
    ''' call in this class.
    ''' </summary>
    Private Shared pt As DataLayer.ProviderType = 2

#End Region

    ''' <summary>
    ''' One Jumbo row, with every value held as text. The date is only parsed when Save runs.
    ''' </summary>
    Public Class Item
#Region "Properties"
        Private _id As String
        Private _userID As String
        Private _datum As String
        Private _zeitVON As String
        Private _zeitBis As String
        Private _blockID As String
        Private _gruppeID As String
        Private _notiz As String
        Private _olEntryID As String
        Private _serieID As String
        Private _updatedBy As String
        Private _updatedWhen As String

        Property ID() As String
            Get
                Return _id
            End Get
            Set(ByVal Value As String)
                _id = Value
            End Set
        End Property

        Property UserID() As String
            Get
                Return _userID
            End Get
            Set(ByVal Value As String)
                _userID = Value
            End Set
        End Property

        Property Datum() As String
            Get
                Return _datum
            End Get
            Set(ByVal Value As String)
                _datum = Value
            End Set
        End Property

        Property ZeitVon() As String
            Get
                Return _zeitVON
            End Get
            Set(ByVal Value As String)
                _zeitVON = Value
            End Set
        End Property


        Property ZeitBis() As String
            Get
                Return _zeitBis
            End Get
            Set(ByVal Value As String)
                _zeitBis = Value
            End Set
        End Property

        Property Block() As String
            Get
                Return _blockID
            End Get
            Set(ByVal Value As String)
                _blockID = Value
            End Set
        End Property

        Property Gruppe() As String
            Get
                Return _gruppeID
            End Get
            Set(ByVal Value As String)
                _gruppeID = Value
            End Set
        End Property

        ''' <summary>
        ''' Backed by the NOTIZ column.
        ''' </summary>
        Property Betreff() As String
            Get
                Return _notiz
            End Get
            Set(ByVal Value As String)
                _notiz = Value
            End Set
        End Property

        ''' <summary>
        ''' Backed by the OLENTRYID column.
        ''' </summary>
        Property OutlookID() As String
            Get
                Return _olEntryID
            End Get
            Set(ByVal Value As String)
                _olEntryID = Value
            End Set
        End Property

        Property SerieID() As String
            Get
                Return _serieID
            End Get
            Set(ByVal Value As String)
                _serieID = Value
            End Set
        End Property

        ''' <summary>
        ''' UpdatedBy and UpdatedWhen are filled only from BENUTZER and MDATUM in CollectData. Save
        ''' never writes them back.
        ''' </summary>
        Property UpdatedBy() As String
            Get
                Return _updatedBy
            End Get
            Set(ByVal Value As String)
                _updatedBy = Value
            End Set
        End Property

        Property UpdatedWhen() As String
            Get
                Return _updatedWhen
            End Get
            Set(ByVal Value As String)
                _updatedWhen = Value
            End Set
        End Property

#End Region

        'Leere Instanz anlegen
        Public Sub New()
            ' UpdatedBy and UpdatedWhen are not set here, so they stay Nothing, while every other
            ' field starts as an empty string.
            _id = String.Empty
            _userID = String.Empty
            _datum = String.Empty
            _zeitVON = String.Empty
            _zeitBis = String.Empty
            _blockID = String.Empty
            _gruppeID = String.Empty
            _notiz = String.Empty
            _olEntryID = String.Empty
            _serieID = String.Empty
        End Sub

        'Instanz mit einem Begin-Datensatz anlegen
        Public Sub New(ByVal dr As DataRow)
            ' Fields are emptied first, and then CollectData overwrites each one from the row.
            _id = String.Empty
            _userID = String.Empty
            _datum = String.Empty
            _zeitVON = String.Empty
            _zeitBis = String.Empty
            _blockID = String.Empty
            _gruppeID = String.Empty
            _notiz = String.Empty
            _olEntryID = String.Empty
            _serieID = String.Empty

            CollectData(dr)
        End Sub

        'Variablen Inhalte aus einem DataRow übernehmen
        Private Sub CollectData(ByVal dr As DataRow)
            ' Each of the twelve columns must exist in the row's table, or the DataRow indexer
            ' throws. Read provides the rows with SELECT *.
            _id = Format.ToString(dr.Item("ID"))
            _datum = Format.ToString(dr.Item("DATUM"))
            _zeitVON = Format.ToString(dr.Item("VON"))
            _zeitBis = Format.ToString(dr.Item("BIS"))
            _userID = Format.ToString(dr.Item("USER_ID"))
            _blockID = Format.ToString(dr.Item("BLOCK"))
            _gruppeID = Format.ToString(dr.Item("GRUPPE_ID"))
            _notiz = Format.ToString(dr.Item("NOTIZ"))
            _olEntryID = Format.ToString(dr.Item("OLENTRYID"))
            _serieID = Format.ToString(dr.Item("SERIEID"))
            _updatedBy = Format.ToString(dr.Item("BENUTZER"))
            _updatedWhen = Format.ToString(dr.Item("MDATUM"))
        End Sub

        ''' <summary>
        ''' Writes the item under its ID through DataLayer.UpdateRow and returns the error message
        ''' from the DbOperationResult. It also changes the item itself: empty times and an empty ID
        ''' are filled in.
        ''' </summary>
        Public Function Save(ByVal benutzerID As String, ByVal connectString As String, ByVal pAddWithParameter As Boolean) _
                                                                                                      As String
            Dim dtTmp As Date

            ' Empty start and end times are stored as 00:00, and the item keeps those values after
            ' the call.
            If _zeitVON.Length = 0 Then
                _zeitVON = "00:00"
            End If
            If _zeitBis.Length = 0 Then
                _zeitBis = "00:00"
            End If
            ' A missing ID gets a new GUID, which stays in _id, so a second Save on the same item
            ' targets the same key.
            If _id.Length = 0 Then
                _id = FormatValue.NewGUID
            End If
            ' If _datum fails Validation.IsDate, today's date is stored instead of the given text.
            dtTmp = Today
            If Validation.IsDate(_datum) Then
                dtTmp = Convert.ToDateTime(_datum)
            End If

            Dim keyFields() As String
            Dim keyValues() As String
            Dim columns() As String
            Dim values() As String

            Dim dbResult As DataLayer.DbOperationResult

            keyFields = {DefTbl.ID}
            keyValues = {_id}
            columns = {DefTbl.DATUM, DefTbl.USER_ID, DefTbl.BLOCK, DefTbl.GRUPPE_ID, DefTbl.NOTIZ, DefTbl.VON, DefTbl.BIS,
                       DefTbl.JAHR, DefTbl.MONAT, DefTbl.DATSORT, DefTbl.SERIEID, DefTbl.OLENTRYID}
            ' Values pair with the columns by position. The one date fills four columns: DATUM as
            ' dd.MM.yyyy, JAHR as the year, MONAT padded so month 7 becomes "07", and DATSORT as
            ' yyyy.MM.dd. Because DATSORT puts the year first, its text order matches date order,
            ' and Read sorts on it by default.
            values = {dtTmp.ToString("dd.MM.yyyy"), _userID, _blockID, _gruppeID, _notiz, _zeitVON, _zeitBis, dtTmp.Year.ToString, dtTmp.Month.ToString.PadLeft(2, CChar("0")),
                      dtTmp.ToString("yyyy.MM.dd"), _serieID, _olEntryID}

            ' Only ID is the key, and benutzerID is passed along with the row values.
            dbResult = DataLayer.UpdateRow(cTableName, keyFields, keyValues, columns, values, benutzerID, connectString, pt,
                                           False, False)

            ' Assigning to the function name sets the return value.
            Save = dbResult.ErrorMessage
        End Function
    End Class
    ''' <summary>
    ''' Builds Item objects from Jumbo rows and keeps them in ItemList.
    ''' </summary>
    Public Class Items

        Private _items As ItemsCollection

        Public Property ItemList As ItemsCollection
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
        ''' filterExpression and sortExpression go into the SQL text as given, and neither may be
        ''' Nothing, since their Length is read. An empty filter selects all rows. An empty sort
        ''' falls back to DATSORT, then VON, which gives date order and then start time.
        ''' </summary>
        Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)
            Dim dt As DataTable
            Dim dr As DataRow
            Dim itm As Item
            Dim strTmp As String
            Dim strOrder As String

            strOrder = sortExpression
            If strOrder.Length = 0 Then
                strOrder = "Jumbo.DATSORT"
                strOrder &= ", Jumbo.VON"
            End If

            strTmp = "SELECT * FROM Jumbo"
            If filterExpression.Length <> 0 Then
                strTmp &= " WHERE " & filterExpression
            End If

            strTmp &= " ORDER BY " & strOrder

            ' Rows are appended without clearing ItemList, so a second Read adds to the first
            ' result. A Nothing table leaves the list unchanged.
            dt = DataLayer.GetData(strTmp, Nothing, connectString, pt, String.Empty, Nothing)

            If dt IsNot Nothing Then
                For Each dr In dt.Rows
                    itm = New Item(dr)
                    ItemList.Add(itm)
                Next
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Typed list over CollectionBase that holds Jumbo.Item objects.
    ''' </summary>
    Public Class ItemsCollection
        Inherits CollectionBase

        Default Public Property Item(ByVal index As Integer) As Jumbo.Item
            Get
                ' The cast fails if something other than an Item was stored. An index outside 0 to
                ' Count-1 throws from the underlying list.
                Return CType(List(index), Jumbo.Item)
            End Get
            Set(ByVal value As Jumbo.Item)
                List(index) = value
            End Set
        End Property

        ''' <summary>
        ''' Declared Friend, so only code in this assembly, such as Items.Read, can add. It returns
        ''' the index of the new entry.
        ''' </summary>
        Friend Function Add(ByVal value As Jumbo.Item) As Integer
            Return List.Add(value)
        End Function
    End Class

#Region "Functions"
    ''' <summary>
    ''' Looks up the ID of the row whose OLENTRYID equals the given Outlook entry number. Single
    ''' quotes are doubled so the value stays inside the SQL string literal.
    ''' </summary>
    Public Shared Function GetID_ByEntryID(ByVal olEntryID As String, ByVal connectString As String) As String
        Dim strTmp As String
        Dim strReturn As String

        strTmp = "SELECT ID FROM Jumbo"
        strTmp &= " WHERE OLENTRYID='" & Replace(olEntryID, "'", "''") & "'"
        strReturn = DataLayer.GetSingleStringValue(strTmp, Nothing, connectString, pt, String.Empty, Nothing)

        Return strReturn
    End Function
    ''' <summary>
    ''' An empty ID returns a German message without touching the database. Otherwise the DataLayer
    ''' error message is returned.
    ''' </summary>
    Public Shared Function Delete(ByVal itemID As String, ByVal connectString As String) As String
        If itemID.Length = 0 Then
            Return "ID nicht definiert"
        End If

        Dim keyFields() As String
        Dim keyValues() As String
        Dim dbResult As DataLayer.DbOperationResult

        keyFields = {"ID"}
        keyValues = {itemID}

        dbResult = DataLayer.DeleteRow(cTableName, keyFields, keyValues, connectString, pt)
        Return dbResult.ErrorMessage
    End Function

    ''' <summary>
    ''' Deletes by user, date and start time, limited to GRUPPE_ID "Event". pDatum must match the
    ''' stored DATUM text exactly, and Save writes that text as dd.MM.yyyy.
    ''' </summary>
    Public Shared Function Delete(ByVal pUserID As String, ByVal pDatum As String, ByVal pZeitVon As String,
                                  ByVal connectString As String) _
    As String
        ' Or evaluates all three tests, so a Nothing argument throws instead of returning the
        ' message.
        If pUserID.Length = 0 Or pDatum.Length = 0 Or pZeitVon.Length = 0 Then
            Return "Mind. ein Wert (USER_ID, DATUM, VON) nicht definiert"
        End If

        Dim keyFields() As String
        Dim keyValues() As String
        Dim dbResult As DataLayer.DbOperationResult

        keyFields =
            {"USER_ID", "DATUM", "VON", "GRUPPE_ID"}
        ' "Event" is written as a literal here. It equals GruppenCd.Veranstaltung, so the two must
        ' change together.
        keyValues = {pUserID, pDatum, pZeitVon, "Event"}


        dbResult = DataLayer.DeleteRow(cTableName, keyFields, keyValues, connectString, pt)
        Return dbResult.ErrorMessage
    End Function

    ''' <summary>
    ''' Keyed on SERIEID instead of ID, so rows are matched by series number. An empty value returns
    ''' a message without a database call.
    ''' </summary>
    Public Shared Function DeleteSerie(ByVal serieItemID As String, ByVal connectString As String) As String
        If serieItemID.Length = 0 Then
            Return "SERIEID nicht definiert"
        End If

        Dim keyFields() As String
        Dim keyValues() As String
        Dim dbResult As DataLayer.DbOperationResult

        keyFields = {"SERIEID"}
        keyValues = {serieItemID}

        dbResult = DataLayer.DeleteRow(cTableName, keyFields, keyValues, connectString, pt)
        Return dbResult.ErrorMessage
    End Function

#End Region

End Class
