' Reads and saves rows of the Verfahren table, each joined to its KPunkt row, for one MODUL,
' BEREICH and FALLID and optionally one ZNR. Items builds the SELECT, with an INNER JOIN on KPunkt
' and, on request, a LEFT JOIN on a pending table. It turns every row that passes RecIsGültig into
' an Item and appends it to its ItemsCollection. Each Item holds the five key values, the editable
' schedule values and read-only KPunkt data. Item.Save writes only the editable values back to the
' Verfahren row matched by the keys. Read never clears List, so calling it twice on one Items
' holds every row twice.
Namespace Verfahren
''' <summary>
''' One Verfahren entry as loaded by Items.Read or built empty by a caller; only the key, date,
''' status, duration and order values can be changed and saved.
''' </summary>
Public Class Item
    Private _modul As String = String.Empty
    Private _bereich As String = String.Empty
    Private _fallID As String = String.Empty
    Private _fallZNR As String = String.Empty

    Private _kpunktID As String = String.Empty
    Private _viewOrder As Int32 = 0
    ''' <summary>
    ''' Dates stay as text here; Save only turns them into a date when Validation.IsDate accepts
    ''' them.
    ''' </summary>
    Private _datum As String = ""
    Private _datumAufgabe As String = ""
    ''' <summary>
    ''' An Item built with the parameterless constructor starts with status "0" and duration 5 until
    ''' the caller sets other values.
    ''' </summary>
    Private _status As String = "0"
    Private _dauer As Int32 = 5

    ''' <summary>
    ''' The Kpunkt fields below are filled only from a DataRow and have no setters, so Save never
    ''' writes them back.
    ''' </summary>
    Private _kpunktFolgeNr As String = ""
    Private _kpunktName As String = ""
    Private _kpunktProzessID As String = ""
    Private _kpunktKalenderID As String = ""
    Private _kpunktDauer As Integer = 0

    Public Property KpunktID() As String
        Get
            Return _kpunktID
        End Get
        Set(ByVal Value As String)
            _kpunktID = Value
        End Set
    End Property

    Public Property DatumPer() As String
        Get
            Return _datum
        End Get
        Set(ByVal Value As String)
            _datum = Value
        End Set
    End Property

    ''' <summary>
    ''' Stays empty unless the DataRow constructor ran with joinAufgabe set.
    ''' </summary>
    Public ReadOnly Property DatumAufgabePer() As String
        Get
            Return _datumAufgabe
        End Get
    End Property

    Public Property Status() As String
        Get
            Return _status
        End Get
        Set(ByVal Value As String)
            _status = Value
        End Set
    End Property

    Public Property Dauer() As Integer
        Get
            Return _dauer
        End Get
        Set(ByVal Value As Integer)
            _dauer = Value
        End Set
    End Property

    Public Property ViewOrder() As Integer
        Get
            Return _viewOrder
        End Get
        Set(ByVal Value As Integer)
            _viewOrder = Value
        End Set
    End Property

    Public ReadOnly Property KpunktFolgeNr() As String
        Get
            Return _kpunktFolgeNr
        End Get
    End Property

    Public ReadOnly Property KpunktName() As String
        Get
            Return _kpunktName
        End Get
    End Property

    Public ReadOnly Property KpunktProzessNr() As String
        Get
            Return _kpunktProzessID
        End Get
    End Property

    Public ReadOnly Property KpunktKalenderID() As String
        Get
            Return _kpunktKalenderID
        End Get
    End Property

    Public ReadOnly Property KpunktDauer() As Integer
        Get
            Return _kpunktDauer
        End Get
    End Property

    Public Property Modul() As String
        Get
            Return _modul
        End Get
        Set(ByVal Value As String)
            _modul = Value
        End Set
    End Property

    Public Property Bereich() As String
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

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Expects the column names produced by Items.Read, which selects Verfahren.* plus the KPunkt
    ''' columns. A missing column makes DataRow.Item throw, so joinAufgabe must match the flag the
    ''' query was built with, because AUFGABE_DATUM exists only then.
    ''' </summary>
    Friend Sub New(ByVal dr As DataRow, ByVal joinAufgabe As Boolean)
        _modul = gecko.runtime.Format.ToString(dr.Item("MODUL"))
        _bereich = gecko.runtime.Format.ToString(dr.Item("BEREICH"))
        _fallID = gecko.runtime.Format.ToString(dr.Item("FALLID"))
        _fallZNR = gecko.runtime.Format.ToString(dr.Item("ZNR"))

        _datum = gecko.runtime.Format.ToString(dr.Item("DATUM"))
        _status = gecko.runtime.Format.ToString(dr.Item("STATUS"))
        _dauer = gecko.runtime.Validation.ToInteger(dr.Item("DAUER"))
        _viewOrder = gecko.runtime.Validation.ToInteger(dr.Item("VIEWORDER"))

        ' Verfahren.ID and KPunkt.ID are equal through the join condition, so this one ID serves
        ' as the KPunkt key.
        _kpunktID = gecko.runtime.Format.ToString(dr.Item("ID"))
        _kpunktFolgeNr = gecko.runtime.Format.ToString(dr.Item("FOLGE"))
        _kpunktName = gecko.runtime.Format.ToString(dr.Item("BEZ"))
        _kpunktDauer = gecko.runtime.Validation.ToInteger(dr.Item("DLZ"))
        _kpunktProzessID = gecko.runtime.Format.ToString(dr.Item("PROZESS_ID"))
        _kpunktKalenderID = gecko.runtime.Format.ToString(dr.Item("KALENDER_ID"))

        If joinAufgabe Then
            _datumAufgabe = gecko.runtime.Format.ToString(dr.Item("AUFGABE_DATUM"))
        End If
    End Sub

    ''' <summary>
    ''' Returns a German message naming the first missing key, without touching the database.
    ''' Otherwise it returns whatever ErrorMessage the UpdateRow result holds.
    ''' </summary>
    Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
        'berprüfung der Herkunftstabelle
        If _modul.Length = 0 Then
            Return "MODUL nicht definiert"
        End If
        If _bereich.Length = 0 Then
            Return "BEREICH nicht definiert"
        End If
        If _fallID.Length = 0 Then
            Return "FALLID nicht definiert"
        End If
        If _kpunktID.Length = 0 Then
            Return "ID KPUNKT nicht definiert"
        End If
        ' Normalises ZNR to at least two digits: empty becomes "00", "5" becomes "05", and "123"
        ' stays as it is because PadLeft never shortens. The field itself is changed, so FallZNR
        ' returns the padded value after Save.
        If _fallZNR.Length = 0 Then
            _fallZNR = "00"
        Else
            _fallZNR = _fallZNR.PadLeft(2, "0"c)
        End If
        Dim datum As String = ""
        Dim sortdat As String = ""
        ' If _datum is not a valid date, both strings stay empty and the update writes empty DATUM
        ' and DATSORT. DATSORT puts the year first, so sorting it as text gives date order.
        If gecko.runtime.Validation.IsDate(_datum) Then
            datum = CDate(_datum).ToString("dd.MM.yyyy")
            sortdat = CDate(_datum).ToString("yyyy.MM.dd")
        End If
        Dim selWhere As String() = {"MODUL", "BEREICH", "FALLID", "ZNR", "ID"}
        Dim selValue As String() = {_modul, _bereich, _fallID, _fallZNR, _kpunktID}
        Dim updCol As String() = {"VIEWORDER", "DATUM", "DATSORT", "STATUS", "DAUER"}
        ' VIEWORDER is padded to three digits, so 7 is stored as "007" and text sorting matches
        ' number order up to 999.
        Dim updValue As String() = {_viewOrder.ToString.PadLeft(3, "0"c), datum, sortdat, _status, _dauer.ToString}

        ' Updates the one Verfahren row whose five key columns match; the remaining arguments pass
        ' straight through to the data layer.
        Dim result As gecko.runtime.DataLayer.DbOperationResult = gecko.runtime.DataLayer.UpdateRow("Verfahren", selWhere, selValue, updCol, updValue, benutzerID, connectString, Basis.pt, False, False)

        Return result.ErrorMessage
    End Function

End Class
''' <summary>
''' Klasse Verfahren.Items beinhaltet alle aufgab der entspecheniden Fall-Pendenz / Raumpendenz
''' </summary>
Public Class Items
    ''' <summary>
    ''' Identifikation welches Verfahren Modul (PEKO Raum, PEKO Person, BAKO) oder BVP
    ''' </summary>
    Private _modulID As String = String.Empty
    ''' <summary>
    ''' Identifikation Bereich zu welchem das Modul gehört.
    ''' Bei BVP = "EBAU", BAKO = "KOA_BAKO", PEKO Raum und PEKO Person = "GABE" / "LIZE"
    ''' </summary>
    Private _bereichID As String = String.Empty
    ''' <summary>
    ''' Die Fallnummer einer Raumpendenz, die Fall-ID einer Personenpendenz 
    ''' </summary>
    Private _fallID As String = String.Empty
    ''' <summary>
    ''' Die Fall-Zusatz-Nummer einer Raumpendenz, Beim BAKO Namensnummer. 
    ''' </summary>
    Private _fallZNR As String = String.Empty
    ''' <summary>
    ''' Die Kollektion beinhaltet alle Aufgaben
    ''' </summary>
    Private _items As ItemsCollection = New ItemsCollection()

    ''' <summary>
    ''' The setter replaces the whole collection, and Read then appends to whatever collection is
    ''' set.
    ''' </summary>
    Public Property List() As ItemsCollection
        Get
            Return _items
        End Get
        Set(ByVal Value As ItemsCollection)
            _items = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores the filter used by Read. An empty fallZNR means no ZNR filter, but it must not be
    ''' Nothing because Read reads its Length.
    ''' </summary>
    Public Sub New(ByVal modulID As String, ByVal bereichID As String, ByVal fallID As String, ByVal fallZNR As String)
        _modulID = modulID
        _bereichID = bereichID
        _fallID = fallID
        _fallZNR = fallZNR
    End Sub
    Public Sub Read(ByVal sort As String, ByVal connectString As String, Optional joinAufgabe As Boolean = False)
        'Schema für den Select aufbauen

        Dim pendenzTablename As String = "PendenzPos"
        ' BAKO keeps its pending rows in PenPos; every other module uses PendenzPos.
        If _modulID = "BAKO" Then
            pendenzTablename = "PenPos"
        End If
        ' An empty sort falls back to view order, then KPunkt sequence. Any other value must pass
        ' IsSortList or Read throws ArgumentException before querying. Nothing as sort fails on
        ' Length.
        Dim sqlSort As String = sort
        If sqlSort.Length = 0 Then
            sqlSort = "Verfahren.VIEWORDER, KPunkt.FOLGE"
        ElseIf Not IsSortList(sqlSort) Then
            Throw New ArgumentException("Ungültige Sortierung", "sort")
        End If

        Dim sql As String = "SELECT Verfahren.*"
        sql = sql & ", KPunkt.FOLGE"
        sql = sql & ", KPunkt.BEZ"
        sql = sql & ", KPunkt.PROZESS_ID"
        sql = sql & ", KPunkt.DLZ"
        sql = sql & ", KPunkt.KALENDER_ID"
        sql = sql & ", KPunkt.GULTIGVON"
        sql = sql & ", KPunkt.GULTIGBIS"
        ' The alias keeps the pending date apart from Verfahren.DATUM; Item reads it under the
        ' name AUFGABE_DATUM.
        If joinAufgabe Then
            sql = sql & ", " & pendenzTablename & ".DATUM AS AUFGABE_DATUM"
        End If

        sql = sql & " FROM Verfahren"
        sql = sql & " INNER JOIN KPunkt ON (Verfahren.ID=KPunkt.ID"
        sql = sql & " AND Verfahren.MODUL=KPunkt.MODUL"
        sql = sql & " AND Verfahren.BEREICH=KPunkt.BEREICH)"

        ' A LEFT JOIN keeps Verfahren rows that have no pending row. For PEKO the match also needs
        ' BEREICH to be equal.
        If joinAufgabe Then
            sql = sql & " LEFT JOIN " & pendenzTablename & " ON (Verfahren.ID=" & pendenzTablename & ".ID"
            sql = sql & " AND Verfahren.FALLID=" & pendenzTablename & ".FALLID"
            sql = sql & " AND Verfahren.ZNR=" & pendenzTablename & ".ZNR"
            If _modulID = "PEKO" Then
                sql = sql & " AND Verfahren.BEREICH=" & pendenzTablename & ".BEREICH"
            End If
            sql = sql & ")"
        End If

        ' Each filter value is quoted with its single quotes doubled, so a value A'B becomes
        ' 'A''B' in the SQL text.
        sql = sql & " WHERE Verfahren.MODUL='" & Replace(_modulID, "'", "''") & "'"
        sql = sql & " AND Verfahren.BEREICH='" & Replace(_bereichID, "'", "''") & "'"
        sql = sql & " AND Verfahren.FALLID='" & Replace(_fallID, "'", "''") & "'"
        ' Without a ZNR, the query returns the entries of every ZNR under the FALLID.
        If _fallZNR.Length <> 0 Then
            sql = sql & " AND Verfahren.ZNR='" & Replace(_fallZNR, "'", "''") & "'"
        End If

        ' The sort text is inserted verbatim, which is why the non-default form is checked by
        ' IsSortList first.
        sql = sql & " ORDER BY " & sqlSort
        Dim dt As DataTable = gecko.runtime.DataLayer.GetData(sql, Nothing, connectString, Basis.pt, "", Nothing)
        ' If GetData returns Nothing, List is left as it was.
        If Not dt Is Nothing Then
            Dim verfahrenItem As Item
            For Each dr As DataRow In dt.Rows
                ' Rows that RecIsGültig rejects are skipped, so List can hold fewer entries than
                ' the query returned.
                If gecko.runtime.Validation.RecIsGültig(dr, True, "") Then
                    verfahrenItem = New Item(dr, joinAufgabe)
                    List.Add(verfahrenItem)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Splits on commas and trims each term. Each term must be one or more dot-separated word
    ''' names, each optionally in square brackets, optionally followed by ASC or DESC in any case.
    ''' "Verfahren.DATSORT desc, [KPunkt].FOLGE" passes. "DATUM + 1" fails, and so does a trailing
    ''' comma, because its empty term does not match.
    ''' </summary>
    Private Shared Function IsSortList(ByVal sortList As String) As Boolean
        For Each term As String In sortList.Split(","c)
            If Not System.Text.RegularExpressions.Regex.IsMatch(term.Trim(), "^\[?\w+\]?(\.\[?\w+\]?)*(\s+(ASC|DESC))?$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                Return False
            End If
        Next
        Return True
    End Function
End Class
''' <summary>
''' Die Klasse Verfahren beinhaltet alle Verfahren-Items (Klasse Items), welche zu diesem Fall gehören
''' </summary>
Public Class ItemsCollection
    Inherits System.Collections.CollectionBase

    ''' <summary>
    ''' Casts the stored object back to Item. An index outside the list throws from CollectionBase.
    ''' </summary>
    Default Public Property Item(ByVal index As Int32) As Item
        Get
            Return CType(List(index), Item)
        End Get
        Set(ByVal Value As Item)
            List(index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Friend, so only this assembly fills the collection; it returns the index of the new entry.
    ''' </summary>
    Friend Function Add(ByVal value As Item) As Int32
        Return (List.Add(value))
    End Function

End Class

End Namespace
