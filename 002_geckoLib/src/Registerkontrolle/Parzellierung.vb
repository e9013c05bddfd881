Namespace Registerkontrolle
Public Class Parzellierung

#Region "Shared Stuff..."
    ''' <summary>
    ''' Lists the sub parcels recorded under one top parcel for a case in area HSV, with area as
    ''' [m2] and cadastral value as [Wert], ordered by sub parcel ID.
    ''' </summary>
    Public Shared Function GetItems(ByVal fallID As String, ByVal fallZNR As String, ByVal pParzelleTop As String, ByVal connectString As String) As DataTable
        'Gesuch: Rückbaute/Abbruchgesuch 
        'Art der Arbeit: Abbruch Mauer, Abbruch Nebengebäude, Kanalisation erstellen, Rückbau Kanalisation
        ' Umbaubewilligung, Liegennschaft/Adressänderung (S.o.)
        'Unterstellen nicht betroffen
        'Bauherrschaft/Besitzer: ZusatzName (XXX) ist betroffen

        Dim sSql As String = "Select ID2 as Parzelle, M2 As [m2], KATASTERWERT as [Wert]"
        sSql &= " From PendenzParzMut"
        sSql &= " Where BEREICH='HSV'"
        sSql &= " And FALLID='" & SqlText(fallID) & "'"
        ' ZNR is escaped first and then padded left with zeros to two characters, e.g. "4" becomes
        ' "04", matching how Item.Save stores it.
        sSql &= " And ZNR='" & SqlText(fallZNR).PadLeft(2, "0"c) & "'"
        sSql &= " And ID='" & SqlText(pParzelleTop) & "'"
        sSql &= " Order By ID2"

        Dim dt As DataTable = Data.Db.GetDataTable(sSql, connectString, Data.Db.ConnectionType.Missing)
        Return dt
    End Function
    ''' <summary>
    ''' Deletes one top/sub parcel row from PendenzParzMut after checking that all five key parts
    ''' are non-empty; ZNR is padded to two characters to match stored keys.
    ''' </summary>
    Public Shared Function Delete(ByVal bereichID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal parzelleId_Top As String, ByVal parzelleId_Sub As String, ByVal connectString As String) As String
        If bereichID.Length = 0 Then Return "BEREICH nicht definiert"
        If fallID.Length = 0 Then Return "FALLID nicht definiert"
        If fallZNR.Length = 0 Then Return "FALLZNR nicht definiert"
        If parzelleId_Top.Length = 0 Then Return "ID (Parzelle TOP) nicht definiert"
        If parzelleId_Sub.Length = 0 Then Return "ID2 (Parzelle SUB) nicht definiert"
        fallZNR = fallZNR.PadLeft(2, "0"c)

        Dim saKeyFields() As String = {"BEREICH", "FALLID", "ZNR", "ID", "ID2"}
        Dim saKeyValue() As String = {bereichID, fallID, fallZNR, parzelleId_Top, parzelleId_Sub}
        ' The message from RecDel is returned as is; "" means success.
        Dim s As String = Data.Db.RecDel("PendenzParzMut", saKeyFields, saKeyValue, connectString)
        Return s
    End Function

    ''' <summary>
    ''' Same quote doubling as in Parzellen: each ' becomes '' and Nothing becomes "".
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

#End Region

#Region "Parzellierung.Item..."
    ''' <summary>
    ''' One PendenzParzMut row: a sub parcel under a top parcel within a case, with area and
    ''' cadastral value. Only the fields listed in Save are written back; the read-only ones come
    ''' from the row it was built from.
    ''' </summary>
    Public Class Item
        Private _bereich As String = String.Empty
        Private _fallID As String = String.Empty
        Private _fallZNR As String = String.Empty
        Private _parzelleTopID As String = String.Empty
        Private _parzelleTopBez As String = String.Empty
        Private _parzelleSubID As String = String.Empty
        Private _parzelleSubBez As String = String.Empty
        ''' <summary>
        ''' Filled only from the PARZNR and GBKREISNR columns that Items.Read joins in from the
        ''' Parzelle table; a new Item keeps "".
        ''' </summary>
        Private _parzelleSubKatasterNr As String = ""
        Private _parzelleSubGrundBuchNr As String = ""
        ''' <summary>
        ''' Both stay 0.0 when the row holds a non-numeric value.
        ''' </summary>
        Private _fläche As Double = 0.0
        Private _katasterwert As Double = 0.0

        Public Property FallBereich() As String
            Get
                Return _bereich
            End Get
            Set(ByVal Value As String)
                _bereich = Value
            End Set
        End Property
        Public Property FallID() As String
            Get
                Return _fallID
            End Get
            Set(ByVal Value As String)
                _fallID = Value
            End Set
        End Property
        Public Property FallZNR() As String
            Get
                Return _fallZNR
            End Get
            Set(ByVal Value As String)
                _fallZNR = Value
            End Set
        End Property
        Public Property ParzelleID_TOP() As String
            Get
                Return _parzelleTopID
            End Get
            Set(ByVal Value As String)
                _parzelleTopID = Value
            End Set
        End Property
        Public Property ParzelleID_SUB() As String
            Get
                Return _parzelleSubID
            End Get
            Set(ByVal Value As String)
                _parzelleSubID = Value
            End Set
        End Property
        Public Property ParzelleBez_TOP() As String
            Get
                Return _parzelleTopBez
            End Get
            Set(ByVal Value As String)
                _parzelleTopBez = Value
            End Set
        End Property
        Public Property ParzelleBez_SUB() As String
            Get
                Return _parzelleSubBez
            End Get
            Set(ByVal Value As String)
                _parzelleSubBez = Value
            End Set
        End Property
        ''' <summary>
        ''' Read-only because these belong to the Parzelle table, not to PendenzParzMut, and Save
        ''' never writes them.
        ''' </summary>
        Public ReadOnly Property ParzelleKatasterNr_SUB() As String
            Get
                Return _parzelleSubKatasterNr
            End Get
        End Property
        Public ReadOnly Property ParzelleGrundBuchNr_SUB() As String
            Get
                Return _parzelleSubGrundBuchNr
            End Get
        End Property
        Public Property Fläche() As Double
            Get
                Return _fläche
            End Get
            Set(ByVal Value As Double)
                _fläche = Value
            End Set
        End Property
        Public Property Katasterwert() As Double
            Get
                Return _katasterwert
            End Get
            Set(ByVal Value As Double)
                _katasterwert = Value
            End Set
        End Property
        ''' <summary>
        ''' Taken from the row's MDATUM and BENUTZER columns; it stays Nothing on an Item made with
        ''' the empty constructor.
        ''' </summary>
        Public ReadOnly Property MutiertAm() As String
            Get
                Return r_mutiertAm
            End Get
        End Property
        Private r_mutiertAm As String
        Public ReadOnly Property MutiertDurch() As String
            Get
                Return r_mutiertDurch
            End Get
        End Property
        Private r_mutiertDurch As String

#Region "new, collect..."
        Public Sub New()
            'do nothing
        End Sub
        ''' <summary>
        ''' The row must carry every column that CollectData reads, as the rows from Items.Read do;
        ''' the columns from GetItems are renamed and do not match.
        ''' </summary>
        Public Sub New(ByVal dr As DataRow)
            Me.CollectData(dr)
        End Sub
        ''' <summary>
        ''' Copies one joined row into the fields by column name, passing every value through
        ''' Runtime.Check.IsVar first.
        ''' </summary>
        Private Sub CollectData(ByVal dr As DataRow)
            _bereich = Runtime.Check.IsVar(dr("BEREICH"))
            _fallID = Runtime.Check.IsVar(dr("FALLID"))
            _fallZNR = Runtime.Check.IsVar(dr("ZNR"))

            _parzelleTopID = Runtime.Check.IsVar(dr("ID"))
            _parzelleTopBez = Runtime.Check.IsVar(dr("BEZ"))
            _parzelleSubID = Runtime.Check.IsVar(dr("ID2"))
            _parzelleSubBez = Runtime.Check.IsVar(dr("BEZ2"))

            ' Checked before CDbl so that non-numeric values keep 0.0 instead of failing the
            ' conversion.
            If Runtime.Check.IsNumeric(Runtime.Check.IsVar(dr("M2"))) = True Then _fläche = CDbl(dr("M2"))
            If Runtime.Check.IsNumeric(Runtime.Check.IsVar(dr("KATASTERWERT"))) = True Then _katasterwert = CDbl(dr("KATASTERWERT"))

            _parzelleSubKatasterNr = Runtime.Check.IsVar(dr("PARZNR"))
            _parzelleSubGrundBuchNr = Runtime.Check.IsVar(dr("GBKREISNR"))

            Me.r_mutiertAm = Runtime.Check.IsVar(dr("MDATUM"))
            Me.r_mutiertDurch = Runtime.Check.IsVar(dr("BENUTZER"))
        End Sub
#End Region

#Region "save functions..."
        ''' <summary>
        ''' Validates the five key parts, fills missing descriptions, then updates the row if its
        ''' key exists or inserts it. Returns "" or the database message.
        ''' </summary>
        Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
            If _bereich.Length = 0 Then Return "BEREICH nicht definiert"
            If _fallID.Length = 0 Then Return "FALLID nicht definiert"
            If _fallZNR.Length = 0 Then Return "ZNR nicht definiert"
            If _parzelleTopID.Length = 0 Then Return "ID nicht definiert"
            If _parzelleSubID.Length = 0 Then Return "ID2 nicht definiert"
            ' Pads the stored field itself, so after Save the Item's FallZNR reads "04" where "4"
            ' was set.
            _fallZNR = _fallZNR.PadLeft(2, "0"c)

            ' An empty description is filled from the parcel's Objektadresse, with "-" when none
            ' is found, so the saved BEZ and BEZ2 are never empty.
            If _parzelleTopBez.Length = 0 Then
                _parzelleTopBez = gecko.lib.Karteien.Parzelle.Objektadresse(Me._parzelleTopID, False, connectString)
                If _parzelleTopBez.Length = 0 Then _parzelleTopBez = "-"
            End If
            If _parzelleSubBez.Length = 0 Then
                _parzelleSubBez = gecko.lib.Karteien.Parzelle.Objektadresse(Me._parzelleSubID, False, connectString)
                If _parzelleSubBez.Length = 0 Then _parzelleSubBez = "-"
            End If

            Dim saKeyFields() As String = {"BEREICH", "FALLID", "ZNR", "ID", "ID2"}
            Dim saKeyValue() As String = {_bereich, _fallID, _fallZNR, _parzelleTopID, _parzelleSubID}
            Dim saFields() As String = {"BEREICH", "FALLID", "ZNR", "ID", "ID2", "BEZ", "BEZ2", "M2", "KATASTERWERT"}
            ' Area and value are written with Double.ToString, so the text follows the current
            ' culture, e.g. 1234.5 may become "1234,5".
            Dim saValues() As String = {_bereich, _fallID, _fallZNR, _parzelleTopID, _parzelleSubID, _parzelleTopBez, _parzelleSubBez, _fläche.ToString, _katasterwert.ToString}

            Dim s As String
            ' Upsert on the five-field key: the key fields are also rewritten by RecEdit with
            ' their own values.
            If Data.Db.RecIsAdded("PendenzParzMut", saKeyFields, saKeyValue, connectString, Nothing) = True Then
                s = Data.Db.RecEdit("PendenzParzMut", saFields, saValues, saKeyFields, saKeyValue, benutzerID, connectString, False)
            Else
                s = Data.Db.RecAdd("PendenzParzMut", saFields, saValues, benutzerID, connectString, False)
            End If

            Return s
        End Function
#End Region
    End Class
#End Region

#Region "Parzellierung.Items..."
    ''' <summary>
    ''' Holds Item objects loaded by Read in a typed collection; the List property can be replaced
    ''' from outside.
    ''' </summary>
    Public Class Items
        Private _items As ItemsCollection = New ItemsCollection
        Public Sub New()
            'do nothing
        End Sub
        Public Property List() As ItemsCollection
            Get
                Return _items
            End Get
            Set(ByVal Value As ItemsCollection)
                _items = Value
            End Set
        End Property

#Region "read from database..."
        ''' <summary>
        ''' Loads PendenzParzMut rows joined to Parzelle into Items. filterExpression is appended as
        ''' raw SQL after And, and an empty sortExpression falls back to top then sub parcel ID.
        ''' </summary>
        Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)
            Dim s As String = sortExpression
            If s.Length = 0 Then s = "PendenzParzMut.ID, PendenzParzMut.ID2"

            Dim sSql As String = "Select PendenzParzMut.*, "
            sSql &= "Parzelle.PARZNR, "
            sSql &= "Parzelle.GBKREISNR"
            sSql &= " From PendenzParzMut, Parzelle"
            ' An inner join on the sub parcel ID, so mutation rows whose ID2 has no Parzelle row
            ' are not loaded.
            sSql &= " Where (PendenzParzMut.ID2 = Parzelle.ID)"
            ' An Integer Length converts to Boolean, so any non-empty filter is added.
            If filterExpression.Length Then sSql &= " And " & filterExpression
            sSql &= " Order By " & s

            Dim dt As DataTable = Data.Db.GetDataTable(sSql, connectString, Data.Db.ConnectionType.Missing)
            If dt Is Nothing = False Then
                Dim dr As DataRow
                Dim it As Item
                ' Rows are appended to the existing list; calling Read twice without a new List
                ' keeps the earlier items.
                For Each dr In dt.Rows
                    it = New Item(dr)
                    Me.List.Add(it)
                Next
            End If
        End Sub
#End Region

    End Class
    ''' <summary>
    ''' A typed wrapper over CollectionBase; the indexer casts stored objects back to Item.
    ''' </summary>
    Public Class ItemsCollection : Inherits CollectionBase
        Default Public Property Item(ByVal index As Integer) As Item
            Get
                Return CType(List.Item(index), Item)
            End Get
            Set(ByVal Value As Item)
                List.Item(index) = Value
            End Set
        End Property
        ''' <summary>
        ''' Friend, so only code in this assembly, such as Items.Read, can add entries.
        ''' </summary>
        Friend Function Add(ByVal value As Item) As Integer
            Return (List.Add(value))
        End Function
    End Class
#End Region

End Class
End Namespace
