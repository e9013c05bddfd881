Option Explicit On
Option Strict On
Imports gecko.lib.Runtime
Imports gecko.lib.Data
Imports gecko.lib.Karteien.Mandant
Namespace Akte
''' <summary>
''' Each instance fixes one table for all its queries. Bereich "BG" maps to PenRecht and any other
''' Bereich to PendenzRecht. PendenzRecht also carries a BEREICH column, so queries on it are
''' narrowed to the stored Bereich. Items are loaded through Items.Read or GetItems, and written
''' back through Item.Save. Group and outcome lists are built from the constants declared in this
''' class.
''' </summary>
Public Class Rechtsmittel

#Region "Item"
    ''' <summary>
    ''' Holds one record with every column kept as a string. An Item is either created empty for a
    ''' Bereich and filled through its properties, or built from a DataRow; Save then writes it to
    ''' the table chosen at construction.
    ''' </summary>
    Public Class Item
#Region "Properties"
        Public Property ID As String
            Get
                Return _itemID
            End Get
            Set(ByVal value As String)
                _itemID = value
            End Set
        End Property
        Public Property BEZ As String
            Get
                Return _bezeichnung
            End Get
            Set(ByVal value As String)
                _bezeichnung = value
            End Set
        End Property
        Public Property AdressID As String
            Get
                Return _adressID
            End Get
            Set(ByVal value As String)
                _adressID = value
            End Set
        End Property
        Public Property Gruppe As String
            Get
                Return _gruppe
            End Get
            Set(ByVal value As String)
                _gruppe = value
            End Set
        End Property
        Public Property EingangAm As String
            Get
                Return _eingangAm
            End Get
            Set(ByVal value As String)
                _eingangAm = value
            End Set
        End Property
        Public Property AntwortAm As String
            Get
                Return _antwortAm
            End Get
            Set(ByVal value As String)
                _antwortAm = value
            End Set
        End Property
        Public Property Verfahrensausgang As String
            Get
                Return _verfahrensAusgang
            End Get
            Set(ByVal value As String)
                _verfahrensAusgang = value
            End Set
        End Property
        Public Property Notizen As String
            Get
                Return _notiz
            End Get
            Set(ByVal value As String)
                _notiz = value
            End Set
        End Property
        Public Property FallID As String
            Get
                Return _fallID
            End Get
            Set(ByVal value As String)
                _fallID = value
            End Set
        End Property
        Public Property FallZNR As String
            Get
                Return _fallZNR
            End Get
            Set(ByVal value As String)
                _fallZNR = value
            End Set
        End Property
        Public Property FallBEREICH As String
            Get
                Return _fallBEREICH
            End Get
            Set(ByVal value As String)
                _fallBEREICH = value
            End Set
        End Property
#End Region
#Region "constructors"
        ''' <summary>
        ''' An empty id or "BG" selects PenRecht; any other id selects PendenzRecht and is
        ''' remembered. Or does not short-circuit, and Length is read first, so a Nothing bereichID
        ''' throws a NullReferenceException.
        ''' </summary>
        Sub New(ByVal bereichID As String)
            _tableName = ""
            _bereichID = ""
            If bereichID.Length = 0 Or bereichID = "BG" Then
                _tableName = "PenRecht"
            Else
                _tableName = "PendenzRecht"
                _bereichID = bereichID
            End If
        End Sub
        ''' <summary>
        ''' The table is inferred from the row itself: if the source DataTable has a BEREICH column,
        ''' the item belongs to PendenzRecht and CollectData also reads FallBEREICH. _bereichID
        ''' stays empty on this path.
        ''' </summary>
        Sub New(ByVal dr As DataRow)
            _tableName = If(dr.Table.Columns.Contains("BEREICH"), "PendenzRecht", "PenRecht")
            _bereichID = ""
            CollectData(dr)
        End Sub
#End Region
#Region "privat"
        ''' <summary>
        ''' All fields start as empty strings, so the Length checks in Save work on a freshly
        ''' constructed Item without null tests.
        ''' </summary>
        Private _itemID As String = String.Empty
        Private _adressID As String = String.Empty
        Private _bezeichnung As String = String.Empty
        Private _fallID As String = String.Empty
        Private _fallZNR As String = String.Empty
        Private _fallBEREICH As String = String.Empty
        Private _gruppe As String = String.Empty
        Private _eingangAm As String = String.Empty
        Private _antwortAm As String = String.Empty
        Private _notiz As String = String.Empty
        Private _verfahrensAusgang As String = String.Empty
        Private _tableName As String = ""
        Private _bereichID As String = ""

        ''' <summary>
        ''' Every listed column must exist in the row's table, or DataRow.Item throws an
        ''' ArgumentException. A full row such as one from "Select *" is needed; aliased result sets
        ''' do not qualify. BEREICH is read only when the constructor chose PendenzRecht.
        ''' </summary>
        Private Sub CollectData(ByVal dr As DataRow)
            _itemID = IsVar(dr.Item("ID"))
            _gruppe = IsVar(dr.Item("TYP"))
            _fallID = IsVar(dr.Item("FALLID"))
            _fallZNR = IsVar(dr.Item("ZNR"))
            _adressID = IsVar(dr.Item("ADRESSID"))
            _bezeichnung = IsVar(dr.Item("BEZ"))
            _eingangAm = IsVar(dr.Item("EINGANG"))
            _antwortAm = IsVar(dr.Item("ERLEDIGT"))
            _verfahrensAusgang = IsVar(dr.Item("AUSGANG"))
            _notiz = IsVar(dr.Item("BUCHTXT"))
            If _tableName = "PendenzRecht" Then
                _fallBEREICH = IsVar(dr.Item("BEREICH"))
            End If
        End Sub
#End Region
#Region "functions"
        ''' <summary>
        ''' Save first checks the required fields, then fills in defaults, then builds parallel
        ''' field and value arrays and chooses between editing and adding. Nothing is written when a
        ''' check fails.
        ''' </summary>
        Public Function Save(ByVal benutzerID As String,
                               ByVal connectString As String) As String
            '-----------------------------
            'Aufgabe..: Datensatz speichern
            'Parameter: benutzerID - ID des angemeldeten Benutzers
            'Return...: String.Empty bei Erfolg, sonst Fehlermeldung
            'Extern...: -
            '-----------------------------
            If _fallID.Length = 0 Then Return "FALLID nicht definiert"
            ' The checks run in a fixed order, and only the first missing value is reported. For
            ' example, with both ZNR and TYP empty, the message names ZNR.
            If _fallZNR.Length = 0 Then Return "ZNR nicht definiert"
            If _gruppe.Length = 0 Then Return "TYP nicht definiert"
            If _adressID.Length = 0 Then Return "ADRESSID nicht definiert"
            If _tableName = "PendenzRecht" Then
                ' BEREICH is only required for PendenzRecht, because PenRecht has no such column.
                If _fallBEREICH.Length = 0 Then Return "BEREICH nicht definiert"
            End If
            ' The new ID is stored on the item itself, so a second Save of the same object finds
            ' the row and edits it instead of adding another one.
            If _itemID.Length = 0 Then _itemID = Db.GetNewID()
            If _bezeichnung.Length = 0 Then _bezeichnung = "<untitled>"
            ' The outcome is kept only when the answer date parses as a date. For example, an
            ' empty AntwortAm stores AUSGANG as "-", whatever Verfahrensausgang held.
            If Not IsDate(_antwortAm) Then _verfahrensAusgang = "-"
            '___definieren: Schlüsselfeldliste und Schlüsselfeldwertliste (Parameter für Recadd)
            Dim Schluesselfelder(0) As String
            ' The record is identified by its ID alone, so the key arrays have a single element.
            Dim Schluesselwerte(0) As String
            Schluesselfelder(0) = "ID"
            Schluesselwerte(0) = _itemID
            '___definieren: Feldliste und Feldwertliste (Parameter für Recadd)
            Dim Felder(9) As String
            ' Dim X(9) gives ten elements, indices 0 to 9. For PendenzRecht the arrays are
            ' re-created with eleven elements to make room for BEREICH. No Preserve is needed
            ' because nothing has been assigned yet.
            Dim Werte(9) As String
            If _tableName = "PendenzRecht" Then
                ReDim Felder(10)
                ReDim Werte(10)
            End If
            ' Felder and Werte are index-aligned: Felder(i) names the column that receives
            ' Werte(i). Adding a column means extending both arrays at the same index and resizing
            ' them.
            Felder(0) = "ID"
            Felder(1) = "TYP"
            Felder(2) = "FALLID"
            Felder(3) = "ZNR"
            Felder(4) = "ADRESSID"
            Felder(5) = "BEZ"
            Felder(6) = "EINGANG"
            Felder(7) = "ERLEDIGT"
            Felder(8) = "BUCHTXT"
            Felder(9) = "AUSGANG"
            If _tableName = "PendenzRecht" Then
                Felder(10) = "BEREICH"
            End If
            Werte(0) = _itemID
            Werte(1) = _gruppe
            Werte(2) = _fallID
            ' The ZNR is stored with at least two digits: "5" becomes "05", while "12" and "123"
            ' are unchanged.
            Werte(3) = _fallZNR.PadLeft(2, "0"c) 'mit 0 auffüllen
            Werte(4) = _adressID
            Werte(5) = _bezeichnung
            Werte(6) = _eingangAm
            Werte(7) = _antwortAm
            Werte(8) = _notiz
            Werte(9) = _verfahrensAusgang
            If _tableName = "PendenzRecht" Then
                Werte(10) = _fallBEREICH
            End If
            '___Sicherung ausführen
            Dim err As String
            ' The existence check uses the same ID key. When it returns True, the row is updated
            ' through RecEdit, keyed on ID; otherwise RecAdd inserts all fields. The string
            ' returned by either call is passed straight back, empty meaning success as the header
            ' states.
            If Db.RecIsAdded(_tableName, Schluesselfelder, Schluesselwerte, connectString, Nothing) Then
                err = Db.RecEdit(_tableName, Felder, Werte, Schluesselfelder, Schluesselwerte, _
                      benutzerID, connectString, False)
            Else
                err = Db.RecAdd(_tableName, Felder, Werte, benutzerID, connectString, False)
            End If
            Return err
        End Function
#End Region
    End Class
#End Region
#Region "ItemsCollection"
    ''' <summary>
    ''' A typed wrapper over CollectionBase that stores Item objects. Add is Friend, so outside the
    ''' assembly the collection can be read and its slots replaced, but not extended.
    ''' </summary>
    Public Class ItemsCollection
        Inherits System.Collections.CollectionBase
        Default Public Property Item(ByVal index As Integer) As Item
            Get
                ' Indexes outside 0 to Count-1 raise the ArgumentOutOfRangeException of the
                ' underlying list.
                Return CType(List(index), Item)
            End Get
            Set(ByVal Value As Item)
                List(index) = Value
            End Set
        End Property
        Friend Function Add(ByVal value As Item) As Integer
            Return (List.Add(value))
        End Function
    End Class
#End Region
#Region "Items"
    ''' <summary>
    ''' Loads many Item records in one query into an ItemsCollection.
    ''' </summary>
    Public Class Items
#Region "Properties"
        Public Property List As ItemsCollection
            Get
                Return _items
            End Get
            Set(ByVal value As ItemsCollection)
                _items = value
            End Set
        End Property
#End Region
#Region "constructors"
        ''' <summary>
        ''' Uses the same table rule as Item but keeps no Bereich. Read therefore narrows by BEREICH
        ''' only if the caller's filter says so.
        ''' </summary>
        Sub New(ByVal bereichID As String)
            _tableName = ""
            If bereichID.Length = 0 Or bereichID = "BG" Then
                _tableName = "PenRecht"
            Else
                _tableName = "PendenzRecht"
            End If
        End Sub
#End Region
#Region "privat"
        ''' <summary>
        ''' The collection is created once, and Read only appends to it. Calling Read twice on the
        ''' same instance therefore holds both result sets.
        ''' </summary>
        Private _items As New ItemsCollection
        Private _tableName As String = ""
#End Region
#Region "functions"
        Public Sub Read(ByVal filter As String,
                        ByVal sort As String,
                        ByVal connectString As String)
            '---------------------------------------------
            'Aufgabe      - bestückt Items mit Daten einer db-Tabelle
            'Parameter    - (S) filter ]
            '               (S) sort   ]  siehe GetDataTable
            '---------------------------------------------
            If sort.Length = 0 Then sort = "BEZ"
            ' filter and sort are inserted verbatim as SQL text, and sort defaults to BEZ. For
            ' example, filter "TYP='Rekurse'" on PenRecht yields "Select * From PenRecht Where
            ' LC<>'J' And TYP='Rekurse' Order By BEZ". Rows with LC='J' are always excluded.
            Dim sql As String = "Select * From " & _tableName
            sql &= " Where LC<>'J'"
            If filter.Length <> 0 Then sql &= " And " & filter
            sql &= " Order By " & sort
            '____Daten lesen
            Dim dt As DataTable = Db.GetDataTable(sql, connectString, Db.ConnectionType.Missing)
            ' A Nothing table leaves the collection as it was and raises no error.
            If dt Is Nothing Then Exit Sub
            '____Tabelle durchlaufen und Items-Collection füllen
            For Each dr As DataRow In dt.Rows
                ' Each row becomes an Item through the DataRow constructor, which derives its
                ' table from whether the result has a BEREICH column.
                Dim aItem As New Item(dr)
                List.Add(aItem)
            Next
        End Sub
#End Region
    End Class
#End Region
#Region "GruppenTyp - niedergelegte Rechtsmittel - von Vormundschaftsbehörden an Rekursinstanzen"
    ''' <summary>
    ''' Used only as holders for constants. A VB Structure must declare at least one instance
    ''' member, which is what dummy provides. GruppeID values are what Save writes into TYP.
    ''' </summary>
    Public Structure GruppeID
        Public dummy As String
        Public Const Einsprache As String = "Rekurse"
        Public Const Beschwerde As String = "Beschwerden"
        Public Const Fristerstreckung As String = "Fristerstreckung"
        Public Const Rechtsverwahrung As String = "Rechtsverwahrung"
        Public Const Lastenausgleichsbegehren As String = "Lastenausgleich"
    End Structure
    ''' <summary>
    ''' GruppeName holds the display texts matching the GruppeID constants member for member. For
    ''' example, GruppeID.Einsprache "Rekurse" is shown as "Einsprache BH, Rekurse".
    ''' </summary>
    Public Structure GruppeName
        Public dummy As String
        Public Const Einsprache As String = "Einsprache BH, Rekurse"
        Public Const Beschwerde As String = "Beschwerden"
        Public Const Fristerstreckung As String = "Fristerstreckungen"
        Public Const Rechtsverwahrung As String = "Rechtsverwahrungen"
        Public Const Lastenausgleichsbegehren As String = "Lastenausgleichsbegehren"
    End Structure
    ''' <summary>
    ''' These are the values stored in AUSGANG. Weiterzug exists here but is not offered by
    ''' VerfahrensausgangToList.
    ''' </summary>
    Public Structure Verfahrensausgang
        Public dummy As String
        Public Const Gutheissung As String = "Gutheissung"
        Public Const Abweisung As String = "Abweisung"
        Public Const NichtEintretung As String = "NichtEintretung"
        Public Const Rückzug As String = "Rückzug"
        Public Const Weiterzug As String = "Weiterzug"
    End Structure
#End Region
#Region "constructors"
    ''' <summary>
    ''' Unlike Item and Items, an empty id is normalised to "BG" and stored. GetGruppen,
    ''' GetGruppenID, GruppenName and the BEREICH filter in GetItems all read _bereichID.
    ''' </summary>
    Sub New(ByVal bereichID As String)
        _tableName = ""
        _bereichID = ""
        If bereichID.Length = 0 Then bereichID = "BG"
        _bereichID = bereichID
        If _bereichID = "BG" Then
            _tableName = "PenRecht"
        Else
            _tableName = "PendenzRecht"
        End If
    End Sub
#End Region
#Region "privat"
    Private _tableName As String = ""
    Private _bereichID As String = ""

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a quoted SQL literal. For example, a'b
    ''' becomes a''b, and Nothing becomes "".
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function
#End Region
#Region "functions"
    ''' <summary>
    ''' Index 0 is always a placeholder with an empty id and text "...". Non-BG Bereiche get 3
    ''' entries. BG gets 4, or 6 when the firm's canton is "BE". In that case Rechtsverwahrung and
    ''' Lastenausgleich come before Fristerstreckung. The order after the placeholder matches
    ''' GruppenName.
    ''' </summary>
    Public Function GetGruppen(ByVal params As CurrentParameter) As ArrayList
        Dim gruppen As New ArrayList
        gruppen.Add(New myItems("", "...", ""))
        gruppen.Add(New myItems(GruppeID.Einsprache, GruppeName.Einsprache, ""))
        gruppen.Add(New myItems(GruppeID.Beschwerde, GruppeName.Beschwerde, ""))
        If _bereichID = "BG" Then
            If params.FirmaKanton = "BE" Then
                gruppen.Add(New myItems(GruppeID.Rechtsverwahrung, GruppeName.Rechtsverwahrung, ""))
                gruppen.Add(New myItems(GruppeID.Lastenausgleichsbegehren, GruppeName.Lastenausgleichsbegehren, ""))
            End If
            gruppen.Add(New myItems(GruppeID.Fristerstreckung, GruppeName.Fristerstreckung, ""))
        End If
        Return gruppen
    End Function
    ''' <summary>
    ''' Unlike GetGruppen, this returns ids only, with no placeholder and without the
    ''' canton-dependent groups. BG yields three ids and every other Bereich two.
    ''' </summary>
    Public Function GetGruppenID() As String()
        '-----------------------------
        'Aufgabe..: Array mit Gruppen für VB befüllen
        'Parameter: -
        '-----------------------------
        If _bereichID = "BG" Then
            Dim s() As String =
                   {
                    GruppeID.Einsprache,
                    GruppeID.Beschwerde,
                    GruppeID.Fristerstreckung
                    }
            Return s
        Else
            Dim s() As String =
                   {
                    GruppeID.Einsprache,
                    GruppeID.Beschwerde
                    }
            Return s
        End If
    End Function
    ''' <summary>
    ''' The query is keyed by the item ID. The AdressID is returned only when exactly one value
    ''' comes back; no row, several rows or a Nothing result all give "".
    ''' </summary>
    Public Overloads ReadOnly Property AdressID(ByVal fallID As String,
                                       ByVal fallZNR As String,
                                       ByVal itemID As String,
                                       ByVal connectString As String) As String
        Get
            '----------------------------------------------------------
            'Aufgabe......: lese die momentane AdressID
            'Parameter....: (S) fallID............. - fallID
            '               (S) fallZNR............ - fallZNR
            '               (S) itemID............: - itemID
            '               (S) connectString...... - connectionString für Server
            'Return.......: -
            'Extern.......: -
            '----------------------------------------------------------
            Dim objValue As String = ""
            '___Zugang definieren / lesen
            Dim sql As String = "Select ADRESSID From " & _tableName
            sql &= " Where ID='" & SqlText(itemID) & "'"
            Dim results As ArrayList = Db.LoadDataArray(sql, connectString)
            If Not results Is Nothing Then
                If results.Count = 1 Then
                    objValue = IsVar(results(0))
                End If
            End If
            '___Resultat verarbeiten
            Return objValue
        End Get
    End Property
    ''' <summary>
    ''' Returns all non-deleted columns for one case number, sorted by BEZ. ZNR is compared exactly
    ''' as passed, while Save pads it to two digits, so a stored "05" is not found with "5".
    ''' </summary>
    Public Overloads Function GetItems(ByVal fallID As String,
                                       ByVal fallZNR As String,
                                       ByVal connectString As String) As System.Data.DataTable
        'Aufgabe...: Rechtsmittelliste einer Akte anzeigen
        'Parameter.: fallID, fallZNR..: Akte
        '            connectString....: Dbase-Verbindungsstring
        Dim sql As String = "Select * From " & _tableName
        sql &= " Where FALLID='" & SqlText(fallID) & "'"
        sql &= " And ZNR='" & SqlText(fallZNR) & "'"
        If _tableName = "PendenzRecht" Then sql &= " And BEREICH='" & SqlText(_bereichID) & "'"
        sql &= " And LC<>'J'"   'non logical deleted
        sql &= " Order By BEZ"
        Dim dt As DataTable = Db.GetDataTable(sql, connectString, Db.ConnectionType.Missing)
        Return dt
    End Function
    ''' <summary>
    ''' Returns four display columns under German aliases for a grid. An empty pGruppe matches every
    ''' TYP, and any other value must equal a GruppeID constant as stored. The aliased result lacks
    ''' ID and FALLID, so it cannot feed the Item DataRow constructor.
    ''' </summary>
    Public Overloads Function GetItems(ByVal fallID As String,
                                       ByVal fallZNR As String,
                                       ByVal pGruppe As String,
                                       ByVal connectString As String) As System.Data.DataTable
        Dim sql As String = "Select BEZ As Name, EINGANG As [Eingang am], ERLEDIGT As [Antwort am],"
        sql &= " BUCHTXT As [Bemerkungen]"
        sql &= " From " & _tableName
        sql &= " Where FALLID='" & SqlText(fallID) & "'"
        sql &= " And ZNR='" & SqlText(fallZNR) & "'"
        If _tableName = "PendenzRecht" Then sql &= " And BEREICH='" & SqlText(_bereichID) & "'"
        If pGruppe.Length <> 0 Then
            sql &= " And TYP='" & SqlText(pGruppe) & "'"
        End If
        sql &= " And LC<>'J'"   'non logical deleted
        sql &= " Order By BEZ"
        Dim dt As DataTable = Db.GetDataTable(sql, connectString, Db.ConnectionType.Missing)
        Return dt
    End Function
    ''' <summary>
    ''' Removes the row physically by ID. The queries here merely skip rows flagged LC='J'. The
    ''' result of RecDel is returned unchanged.
    ''' </summary>
    Public Function Delete(ByVal itemID As String,
                           ByVal connectString As String) As String
        '----------------------------------------------------------
        'Aufgabe: Datensatz physikalisch löschen
        '----------------------------------------------------------
        Dim fieldsname() As String = {"ID"}
        Dim fieldsvalue() As String = {itemID}
        Return Db.RecDel(_tableName, fieldsname, fieldsvalue, connectString)
    End Function
    ''' <summary>
    ''' Keys are the values stored in AUSGANG and values are the display texts. The first pair is an
    ''' empty key shown as "...". "NichtEintretung" is displayed as "Nicht-Eintretung".
    ''' </summary>
    Public Shared Function VerfahrensausgangToList() As List(Of KeyValuePair(Of String, String))
        Dim lstString As New List(Of KeyValuePair(Of String, String))
        lstString.Add(New KeyValuePair(Of String, String)("", "..."))
        lstString.Add(New KeyValuePair(Of String, String)("Gutheissung", "Gutheissung"))
        lstString.Add(New KeyValuePair(Of String, String)("Abweisung", "Abweisung"))
        lstString.Add(New KeyValuePair(Of String, String)("NichtEintretung", "Nicht-Eintretung"))
        lstString.Add(New KeyValuePair(Of String, String)("Rückzug", "Rückzug"))
        Return lstString
    End Function
    ''' <summary>
    ''' index addresses the same order as GetGruppen without its placeholder. For example, BG with
    ''' canton "BE" and index 4 gives "Fristerstreckungen", and BG elsewhere gives the same for
    ''' index 2. An index past the array raises an IndexOutOfRangeException.
    ''' </summary>
    Public Function GruppenName(ByVal params As CurrentParameter, ByVal index As Integer) As String
        '-----------------------------
        'Aufgabe..: Array mit Gruppen für VB befüllen
        'Parameter: -
        '-----------------------------
        If _bereichID = "BG" Then
            If params.FirmaKanton = "BE" Then
                Dim s() As String =
                    {
                     GruppeName.Einsprache,
                     GruppeName.Beschwerde,
                     GruppeName.Rechtsverwahrung,
                     GruppeName.Lastenausgleichsbegehren,
                     GruppeName.Fristerstreckung
                    }
                Return s(index)
            Else
                Dim s() As String =
                    {
                     GruppeName.Einsprache,
                     GruppeName.Beschwerde,
                     GruppeName.Fristerstreckung
                    }
                Return s(index)
            End If
        Else
            Dim s() As String =
                   {
                    GruppeName.Einsprache,
                    GruppeName.Beschwerde
                    }
            Return s(index)
        End If
    End Function
#End Region
End Class
End Namespace
