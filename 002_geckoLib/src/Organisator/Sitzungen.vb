' Reads, writes and deletes meeting rows in table Sitzungen and their participant rows in
' SitzTeilnehmer. Shared members on Sitzungen and Teilnehmer run direct SQL lookups, deletes and
' bookings. Each nested Items class loads rows into an ItemsCollection of Item objects. Item.Save
' fills in defaults, derives hours and then updates or inserts its row. A row flagged LC='J' is
' soft-deleted: list reads skip it, and deleting a meeting also deletes its participants in the
' same mode. Errors come back as message strings, and an empty string means no error.
Namespace Organisator
Public Class Sitzungen

  ''' <summary>
  ''' Returns the ORGAN column of the meeting with this ID through GetValue, or an empty string when
  ''' no row matches.
  ''' </summary>
  Public Shared ReadOnly Property OrganID(ByVal strItemID As String, ByVal connectString As String) As String
    Get
      Dim c As String = GetValue("ORGAN", strItemID, connectString)
      Return c
    End Get
  End Property

  ''' <summary>
  ''' Returns the DATUM text of the meeting through GetValue. Teilnehmer.Item.Save uses it when the
  ''' caller passes no meeting date.
  ''' </summary>
  Public Shared ReadOnly Property Datum(ByVal strItemID As String, ByVal connectString As String) As String
    Get
      Dim c As String = GetValue("DATUM", strItemID, connectString)
      Return c
    End Get
  End Property

  ''' <summary>
  ''' Builds a one-column select for the meeting ID. Single quotes in the ID are doubled, so a'b
  ''' becomes 'a''b'. The column name goes into the SQL as it stands, which is why callers pass only
  ''' fixed names such as ORGAN and DATUM.
  ''' </summary>
  Private Shared Function GetValue(ByVal strColumnBEZ As String, ByVal strItemID As String, ByVal connectString As String) As String
    Dim arr As ArrayList

    Dim strSql As String = "Select " & strColumnBEZ & " From Sitzungen"
    strSql &= " Where ID='" & Replace(strItemID, "'", "''") & "'"
    arr = Data.Db.LoadDataArray(strSql, connectString)
    ' The count acts as a condition, so any nonzero count is True. Only the first loaded value is
    ' returned; with no rows the method falls through to String.Empty.
    If arr Is Nothing = False AndAlso arr.Count Then

      Dim objItemValue As String = Runtime.Check.IsVar(arr(0))
      Return objItemValue

    End If

    Return String.Empty
  End Function

  ''' <summary>
  ''' Only tests whether a row with this ID exists; LC is selected just to have a column. Because
  ''' the query has no LC condition, rows flagged LC='J' still count as existing.
  ''' </summary>
  Public Shared ReadOnly Property IsExisting(ByVal strItemID As String, ByVal connectString As String) As Boolean
    Get
      Dim arr As ArrayList

      Dim strSql As String = "Select LC From Sitzungen"
      strSql &= " Where ID='" & Replace(strItemID, "'", "''") & "'"
      arr = Data.Db.LoadDataArray(strSql, connectString)
      If arr Is Nothing = False AndAlso arr.Count Then
        Return True
      End If

      Return False
    End Get

  End Property
  ''' <summary>
  ''' An empty ID is rejected before any SQL runs. With setAsDeleted the meeting is flagged LC='J',
  ''' which hides it from Items.Read; otherwise RecDel removes the row keyed on ID. The participants
  ''' are then deleted in the same mode.
  ''' </summary>
  Public Shared Function Delete(ByVal strItemID As String, ByVal setAsDeleted As Boolean, ByVal connectString As String) As String

    If strItemID.Length = 0 Then Return "ID nicht definiert"

    Dim strErrMsg As String = ""

    If setAsDeleted Then

      Dim strSql As String = "Update Sitzungen"
      strSql &= " Set LC='J'"
      strSql &= " Where ID='" & Replace(strItemID, "'", "''") & "'"
      strErrMsg = Data.Db.DbsExecuteX(strSql, connectString)
      ' A failure here returns at once, so the participant rows are left untouched.
      If strErrMsg.Length Then Return strErrMsg

    Else

      Dim arrCol(0) As String
      Dim arrVal(0) As String
      arrCol(0) = "ID"
      arrVal(0) = strItemID

      strErrMsg = Data.Db.RecDel("Sitzungen", arrCol, arrVal, connectString)
      If strErrMsg.Length Then Return strErrMsg

    End If

    ' An empty participant ID makes Teilnehmer.Delete match every participant row of this meeting.
    strErrMsg = Teilnehmer.Delete(strItemID, String.Empty, setAsDeleted, connectString)

    Return strErrMsg

  End Function

  ''' <summary>
  ''' Sets VERBUCHT='J' on the listed meetings, but only on those whose ORGAN equals kommissionsID;
  ''' listed IDs of other organs stay unchanged. An empty list returns an empty string without any
  ''' query.
  ''' </summary>
  Public Shared Function Buchen(ByVal kommissionsID As String, ByVal alItemID As ArrayList, ByVal connectString As String) As String

    If alItemID.Count = 0 Then Return String.Empty

    Dim strInClause As String = ""
    ' Builds a quoted, comma-separated IN list. For example, IDs 12 and a'b give '12','a''b', once
    ' the trailing comma is cut off below.
    For i As Integer = 0 To alItemID.Count - 1
      strInClause &= "'" & Replace(Runtime.Check.IsVar(alItemID(i)), "'", "''") & "',"
    Next
    ' Each element adds at least three characters, so this holds whenever the list is not empty.
    If strInClause.Length Then

      strInClause = strInClause.Substring(0, strInClause.Length - 1)

      Dim strSql As String

      strSql = "Update Sitzungen"
      strSql &= " Set VERBUCHT='J'"
      strSql &= " Where ORGAN='" & Replace(kommissionsID, "'", "''") & "'"
      strSql &= " And ID In (" & strInClause & ")"

      Dim strErrMsg As String = Data.Db.DbsExecuteNoneQuery(strSql, connectString)
      If strErrMsg.Length Then Return strErrMsg

    End If

    Return String.Empty
  End Function

  ''' <summary>
  ''' Loads non-deleted meetings into List. Read appends to the existing collection, so two calls on
  ''' one instance give duplicate entries unless List is replaced in between.
  ''' </summary>
  Public Class Items
    Public Property List() As ItemsCollection
      Set(ByVal Value As ItemsCollection)
        _Items = Value
      End Set
      Get
        Return _Items
      End Get
    End Property
    Private _Items As ItemsCollection

    Public Sub New()
      _Items = New ItemsCollection
    End Sub
    Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)

      Dim strSql As String = "Select * From Sitzungen"
      strSql &= " Where LC<>'J'"
      ' Both expressions are raw SQL fragments added after the LC condition. For example, filter
      ' ORGAN='5' with sort DATSORT gives "Where LC<>'J' And ORGAN='5' Order By DATSORT".
      If filterExpression.Length Then strSql &= " And " & filterExpression
      If sortExpression.Length Then strSql &= " Order By " & sortExpression

      ' A Nothing table leaves List unchanged without raising an error.
      Dim dt As DataTable = Data.Db.GetDataTable(strSql, connectString)
      If dt Is Nothing = False Then

        For Each dr As DataRow In dt.Rows
          Dim objItem As New Sitzungen.Item(dr)
          List.Add(objItem)
        Next

      End If

    End Sub

  End Class
  ''' <summary>
  ''' Typed wrapper over CollectionBase. Add is Friend, so only code in this assembly, such as
  ''' Items.Read, gets the typed Add.
  ''' </summary>
  Public Class ItemsCollection
    Inherits CollectionBase

    Default Public Property Item(ByVal index As Integer) As Item
      Get
        Return List(index)
      End Get
      Set(ByVal Value As Item)
        List(index) = Value
      End Set
    End Property
    Friend Function Add(ByVal value As Item) As Integer
      Return (List.Add(value))
    End Function

  End Class

  ''' <summary>
  ''' One meeting row. Every field starts empty, 0 or False, so a new Item can be filled through its
  ''' properties and then saved.
  ''' </summary>
  Public Class Item

    Public Property ID() As String
      Set(ByVal Value As String)
        _id = Value
      End Set
      Get
        Return _id
      End Get
    End Property
    Private _id As String = String.Empty
    Public Property OrganID() As String
      Set(ByVal Value As String)
        _organID = Value
      End Set
      Get
        Return _organID
      End Get
    End Property
    Private _organID As String = String.Empty
    Public Property ZeitVon() As String
      Set(ByVal Value As String)
        _zeitVon = Value
      End Set
      Get
        Return _zeitVon
      End Get
    End Property
    Private _zeitVon As String = String.Empty
    Public Property ZeitBis() As String
      Set(ByVal Value As String)
        _zeitBis = Value
      End Set
      Get
        Return _zeitBis
      End Get
    End Property
    Private _zeitBis As String = String.Empty
    Public Property Datum() As String
      Set(ByVal Value As String)
        _datum = Value
      End Set
      Get
        Return _datum
      End Get
    End Property
    Private _datum As String = String.Empty
    Public Property Ort() As String
      Set(ByVal Value As String)
        _ort = Value
      End Set
      Get
        Return _ort
      End Get
    End Property
    Private _ort As String = String.Empty
    Public Property Kategorie() As String
      Set(ByVal Value As String)
        _kategorie = Value
      End Set
      Get
        Return _kategorie
      End Get
    End Property
    Private _kategorie As String = String.Empty
    Public Property Menge1() As Double
      Set(ByVal Value As Double)
        _menge1 = Value
      End Set
      Get
        Return _menge1
      End Get
    End Property
    Private _menge1 As Double = 0.0#
    Public Property Notizen() As String
      Set(ByVal Value As String)
        _notizen = Value
      End Set
      Get
        Return _notizen
      End Get
    End Property
    Private _notizen As String = String.Empty
    Public Property Verbucht() As Boolean
      Set(ByVal Value As Boolean)
        _verbucht = Value
      End Set
      Get
        Return _verbucht
      End Get
    End Property
    Private _verbucht As Boolean = False
    Public ReadOnly Property MutiertAm() As String
      Get
        Return _mutiertAm
      End Get
    End Property
    ''' <summary>
    ''' Has no initializer and is set only by CollectData from MDATUM, so it stays Nothing on an
    ''' Item built with the parameterless constructor; the same holds for _mutiertDurch.
    ''' </summary>
    Private _mutiertAm As String
    Public ReadOnly Property MutiertDurch() As String
      Get
        Return _mutiertDurch
      End Get
    End Property
    Private _mutiertDurch As String

    Public Sub New()
    End Sub
    Public Sub New(ByVal dr As DataRow)
      CollectData(dr)
    End Sub
    ''' <summary>
    ''' Copies the columns of a Sitzungen row into the fields. The row must contain every column
    ''' named here, which the Select * in Items.Read provides.
    ''' </summary>
    Private Sub CollectData(ByVal dr As DataRow)

      _id = Runtime.Check.IsVar(dr("ID"))
      _organID = Runtime.Check.IsVar(dr("ORGAN"))
      _zeitVon = Runtime.Check.IsVar(dr("VON"))
      _zeitBis = Runtime.Check.IsVar(dr("BIS"))
      _datum = Runtime.Check.IsVar(dr("DATUM"))
      _ort = Runtime.Check.IsVar(dr("ORT"))
      _kategorie = Runtime.Check.IsVar(dr("KATEGORIE"))
      _notizen = Runtime.Check.IsVar(dr("NOTIZ"))
      ' Only the exact text J sets Verbucht; any other value keeps it False.
      If Runtime.Check.IsVar(dr("VERBUCHT")) = "J" Then _verbucht = True

      Dim strItemValue As String
      strItemValue = Runtime.Check.IsVar(dr("MENGE1"))
      ' An empty or non-numeric MENGE1 leaves Menge1 at 0, and Save then derives it from the
      ' times.
      If Runtime.Check.IsNumeric(strItemValue) Then _menge1 = CDbl(strItemValue)
      _mutiertAm = Runtime.Check.IsVar(dr("MDATUM"))
      _mutiertDurch = Runtime.Check.IsVar(dr("BENUTZER"))

    End Sub

    ''' <summary>
    ''' Needs ID and organ. Fills blank fields, derives the hours, then updates the row if
    ''' RecIsAdded finds the ID, or inserts it otherwise. The defaults are written into the item's
    ''' own fields, so the object shows them after Save.
    ''' </summary>
    Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String

      If _id.Length = 0 Then Return "ID nicht definiert"
      If _organID.Length = 0 Then Return "ORGAN nicht definiert"

      If _notizen.Length = 0 Then _notizen = "-"
      If _kategorie.Length = 0 Then _kategorie = "-"
      If _ort.Length = 0 Then _ort = "-"
      ' An empty date becomes today's date as dd.MM.yyyy text.
      If _datum.Length = 0 Then _datum = Date.Today.ToString("dd.MM.yyyy")
      If _zeitVon.Length = 0 Then _zeitVon = "00:00"
      If _zeitBis.Length = 0 Then _zeitBis = "00:00"

      _zeitVon = Runtime.gFormat.FormatZeit(_zeitVon)
      _zeitBis = Runtime.gFormat.FormatZeit(_zeitBis)
      ' An end earlier than the start is set to the start, so the derived duration is never
      ' negative. For example, 14:00 to 13:00 becomes 14:00 to 14:00, giving 0 hours.
      If CDate(_zeitVon) > CDate(_zeitBis) Then _
        _zeitBis = _zeitVon

      ' Only a zero Menge1 is derived: 08:00 to 10:30 gives TotalHours 2.5. A nonzero value,
      ' whether set by the caller or read from MENGE1, is kept.
      If _menge1 = 0 Then
        Dim TS As TimeSpan = CDate(_zeitBis).Subtract(CDate(_zeitVon))
        _menge1 = TS.TotalHours
      End If

      Dim arrWhereCol(0) As String
      Dim arrWhereVal(0) As String
      arrWhereCol(0) = "ID"
      arrWhereVal(0) = _id

      ' Twelve columns, indices 0 to 11, paired by position with arrVal. Both arrays must stay
      ' aligned when a column is added.
      Dim arrCol(11) As String
      Dim arrVal(11) As String
      arrCol(0) = "ID"
      arrCol(1) = "ORGAN"
      arrCol(2) = "DATUM"
      arrCol(3) = "KATEGORIE"
      arrCol(4) = "ORT"
      arrCol(5) = "NOTIZ"
      arrCol(6) = "VON"
      arrCol(7) = "BIS"
      arrCol(8) = "MENGE1"
      arrCol(9) = "DATSORT"
      arrCol(10) = "JAHR"
      arrCol(11) = "VERBUCHT"

      arrVal(0) = _id
      arrVal(1) = _organID
      arrVal(2) = _datum
      arrVal(3) = _kategorie
      arrVal(4) = _ort
      arrVal(5) = _notizen
      arrVal(6) = _zeitVon
      arrVal(7) = _zeitBis
      arrVal(8) = _menge1.ToString
      ' DATSORT and JAHR are recomputed from the date on every save, so they follow any change to
      ' Datum.
      arrVal(9) = Runtime.gFormat.ConvDatum(_datum, True)
      arrVal(10) = Runtime.Extrakt.Datum(_datum, "y")
      ' VERBUCHT is always written. Saving an item whose Verbucht is False therefore stores N,
      ' even on a row that Buchen set to J.
      arrVal(11) = "N"
      If _verbucht Then arrVal(11) = "J"

      Dim strErrMsg As String

      ' The choice between update and insert depends only on the ID. LC is not among the written
      ' columns, so it keeps its value.
      If Data.Db.RecIsAdded("Sitzungen", arrWhereCol, arrWhereVal, connectString) Then
        strErrMsg = Data.Db.RecEdit("Sitzungen", arrCol, arrVal, arrWhereCol, arrWhereVal, benutzerID, connectString)
      Else
        strErrMsg = Data.Db.RecAdd("Sitzungen", arrCol, arrVal, benutzerID, connectString)
      End If

      Return strErrMsg

    End Function

  End Class

End Class

''' <summary>
''' Participant rows in SitzTeilnehmer, keyed by meeting ID plus PERSON.
''' </summary>
Public Class Teilnehmer

  ''' <summary>
  ''' True for any row with this meeting and person, including rows flagged LC='J'. Add relies on
  ''' this to choose between its update and insert paths.
  ''' </summary>
  Public Shared ReadOnly Property IsExisting(ByVal strItemID As String, ByVal strTeilnehmerID As String, ByVal connectString As String) As Boolean
    Get
      Dim arr As ArrayList

      Dim strSql As String = "Select LC From SitzTeilnehmer"
      strSql &= " Where ID='" & Replace(strItemID, "'", "''") & "'"
      strSql &= " And PERSON='" & Replace(strTeilnehmerID, "'", "''") & "'"
      arr = Data.Db.LoadDataArray(strSql, connectString)
      If arr Is Nothing = False AndAlso arr.Count Then
        Return True
      End If

      Return False
    End Get

  End Property
  ''' <summary>
  ''' An empty strTeilnehmerID targets every participant of the meeting; otherwise only that person
  ''' is targeted. Soft mode sets LC='J', and hard mode calls RecDel with one or two key columns.
  ''' </summary>
  Public Shared Function Delete(ByVal strItemID As String, ByVal strTeilnehmerID As String, ByVal setAsDeleted As Boolean, ByVal connectString As String) As String

    If strItemID.Length = 0 Then Return "ID nicht definiert"

    Dim strErrMsg As String = ""

    If setAsDeleted Then

      Dim strSql As String = "Update SitzTeilnehmer"
      strSql &= " Set LC='J'"
      strSql &= " Where ID='" & Replace(strItemID, "'", "''") & "'"
      If strTeilnehmerID.Length Then _
        strSql &= " And PERSON='" & Replace(strTeilnehmerID, "'", "''") & "'"
      strErrMsg = Data.Db.DbsExecuteNoneQuery(strSql, connectString)

    Else

      Dim arrCol(0) As String
      Dim arrVal(0) As String
      ' The arrays are resized before any element is set, so nothing is lost when ReDim clears
      ' them.
      If strTeilnehmerID.Length Then
        ReDim arrCol(1)
        ReDim arrVal(1)
      End If
      arrCol(0) = "ID"
      arrVal(0) = strItemID
      If strTeilnehmerID.Length Then
        arrCol(1) = "PERSON"
        arrVal(1) = strTeilnehmerID
      End If

      strErrMsg = Data.Db.RecDel("SitzTeilnehmer", arrCol, arrVal, connectString)

    End If

    Return strErrMsg

  End Function

  ''' <summary>
  ''' Four cases. If the participant exists and is present, nothing happens. If the participant
  ''' exists and is absent, ANWESEND is set to 0. If the participant is new and present, a new Item
  ''' is saved with the given times and hours. If the participant is new and absent, nothing is
  ''' stored and an empty string is returned.
  ''' </summary>
  Public Shared Function Add(ByVal strItemID As String, ByVal strTeilnehmerID As String, ByVal boolIsAnwesend As Boolean, _
                             ByVal sitzungsDatum As String, _
                             ByVal strZeitVon As String, ByVal strZeitBis As String, ByVal dblStunden As Double, _
                             ByVal benutzerID As String, ByVal connectString As String) As String

    Dim strErrMsg As String = String.Empty
    If IsExisting(strItemID, strTeilnehmerID, connectString) Then
      If boolIsAnwesend = False Then
        Dim strSql As String = "Update SitzTeilnehmer"
        strSql &= " Set ANWESEND=0"
        strSql &= " Where ID='" & Replace(strItemID, "'", "''") & "'"
        strSql &= " And PERSON='" & Replace(strTeilnehmerID, "'", "''") & "'"
        strErrMsg = Data.Db.DbsExecuteNoneQuery(strSql, connectString)
      End If
    Else
      If boolIsAnwesend Then
        Dim objItem As New Teilnehmer.Item
        objItem.ID = strItemID
        objItem.TeilnehmerID = strTeilnehmerID
        objItem.IsAnwesend = True
        objItem.ZeitVon = strZeitVon
        objItem.ZeitBis = strZeitBis
        objItem.Menge1 = dblStunden

        ' If sitzungsDatum is empty, Save looks up the meeting date itself.
        strErrMsg = objItem.Save(sitzungsDatum, benutzerID, connectString)
      End If
    End If

    Return strErrMsg

  End Function

  ''' <summary>
  ''' Loads participant rows into List. Read appends, just as Sitzungen.Items.Read does.
  ''' </summary>
  Public Class Items
    Public Property List() As ItemsCollection
      Set(ByVal Value As ItemsCollection)
        _Items = Value
      End Set
      Get
        Return _Items
      End Get
    End Property
    Private _Items As ItemsCollection

    Public Sub New()
      _Items = New ItemsCollection
    End Sub
    Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)

      ' Without a sort from the caller, rows are ordered by person ID.
      If sortExpression.Length = 0 Then
        sortExpression = "SitzTeilnehmer.PERSON"
      End If

      ' Joins participants to Adresse by PERSON and to Sitzungen by ID. Rows missing their person
      ' or meeting are dropped, as are rows soft-deleted in either table. ID and LC exist in more
      ' than one joined table, so filter and sort expressions need table prefixes for such
      ' columns.
      Dim strSql As String = "Select SitzTeilnehmer.*, "

      strSql &= "Adresse.NACHNAME, "
      ' The alias VORNAME matches the column name that CollectData reads.
      strSql &= "Adresse.RUFNAME As VORNAME, "
      strSql &= "Sitzungen.DATUM, "
      strSql &= "Sitzungen.ORGAN"
      strSql &= " From SitzTeilnehmer, Adresse, Sitzungen"
      strSql &= " Where (SitzTeilnehmer.PERSON=Adresse.ID)"
      strSql &= " And (SitzTeilnehmer.ID=Sitzungen.ID)"
      strSql &= " And SitzTeilnehmer.LC<>'J'"
      strSql &= " And Sitzungen.LC<>'J'"
      If filterExpression.Length Then strSql &= " And " & filterExpression
      If sortExpression.Length Then strSql &= " Order By " & sortExpression

      Dim dt As DataTable = Data.Db.GetDataTable(strSql, connectString)
      If dt Is Nothing = False Then

        For Each dr As DataRow In dt.Rows
          ' Each Item constructor makes one more database call per row with connectString, for the
          ' role lookup.
          Dim objItem As New Teilnehmer.Item(dr, connectString)
          List.Add(objItem)
        Next

      End If

    End Sub

  End Class
  ''' <summary>
  ''' Typed wrapper over CollectionBase for participant items. Only code in this assembly gets the
  ''' typed Add.
  ''' </summary>
  Public Class ItemsCollection
    Inherits CollectionBase

    Default Public Property Item(ByVal index As Integer) As Item
      Get
        Return List(index)
      End Get
      Set(ByVal Value As Item)
        List(index) = Value
      End Set
    End Property
    Friend Function Add(ByVal value As Item) As Integer
      Return (List.Add(value))
    End Function

  End Class

  ''' <summary>
  ''' One participant row. TeilnehmerName and RolleBezeichnung are filled only when the item is
  ''' built from a row of Items.Read.
  ''' </summary>
  Public Class Item

    Public Property ID() As String
      Set(ByVal Value As String)
        _id = Value
      End Set
      Get
        Return _id
      End Get
    End Property
    Private _id As String = String.Empty
    Public Property TeilnehmerID() As String
      Set(ByVal Value As String)
        _teilnehmerID = Value
      End Set
      Get
        Return _teilnehmerID
      End Get
    End Property
    Private _teilnehmerID As String = String.Empty
    Public Property ZeitVon() As String
      Set(ByVal Value As String)
        _zeitVon = Value
      End Set
      Get
        Return _zeitVon
      End Get
    End Property
    Private _zeitVon As String = String.Empty
    Public Property ZeitBis() As String
      Set(ByVal Value As String)
        _zeitBis = Value
      End Set
      Get
        Return _zeitBis
      End Get
    End Property
    Private _zeitBis As String = String.Empty
    Public Property Ansatz1() As Double
      Set(ByVal Value As Double)
        _ansatz1 = Value
      End Set
      Get
        Return _ansatz1
      End Get
    End Property
    Private _ansatz1 As Double = 0.0#
    Public Property Ansatz2() As Double
      Set(ByVal Value As Double)
        _ansatz2 = Value
      End Set
      Get
        Return _ansatz2
      End Get
    End Property
    Private _ansatz2 As Double = 0.0#
    Public Property Menge1() As Double
      Set(ByVal Value As Double)
        _menge1 = Value
      End Set
      Get
        Return _menge1
      End Get
    End Property
    Private _menge1 As Double = 0.0#
    Public Property Menge2() As Double
      Set(ByVal Value As Double)
        _menge2 = Value
      End Set
      Get
        Return _menge2
      End Get
    End Property
    Private _menge2 As Double = 0.0#
    Public Property Notizen() As String
      Set(ByVal Value As String)
        _notizen = Value
      End Set
      Get
        Return _notizen
      End Get
    End Property
    Private _notizen As String = String.Empty
    Public Property IsAnwesend() As Boolean
      Set(ByVal Value As Boolean)
        _anwesend = Value
      End Set
      Get
        Return _anwesend
      End Get
    End Property
    Private _anwesend As Boolean = False
    Public ReadOnly Property MutiertAm() As String
      Get
        Return _mutiertAm
      End Get
    End Property
    Private _mutiertAm As String
    Public ReadOnly Property MutiertDurch() As String
      Get
        Return _mutiertDurch
      End Get
    End Property
    Private _mutiertDurch As String
    Public ReadOnly Property TeilnehmerName() As String
      Get
        ' Last name, a space, then first name. On an Item built with the parameterless constructor
        ' this gives a single space.
        Return _nachname & " " & _vorname
      End Get
    End Property
    Private _nachname As String = String.Empty
    Private _vorname As String = String.Empty
    Public ReadOnly Property RolleBezeichnung() As String
      Get
        Return _rolleBezeichnung
      End Get
    End Property
    Private _rolleBezeichnung As String = String.Empty

    Public Sub New()
    End Sub
    Public Sub New(ByVal dr As DataRow, ByVal connectString As String)
      CollectData(dr, connectString)
    End Sub
    ''' <summary>
    ''' Besides the SitzTeilnehmer columns, this needs the joined columns ORGAN, DATUM, NACHNAME and
    ''' VORNAME. A plain SitzTeilnehmer row lacks them, and the DataRow indexer throws on a missing
    ''' column.
    ''' </summary>
    Private Sub CollectData(ByVal dr As DataRow, ByVal connectString As String)

      _id = Runtime.Check.IsVar(dr("ID"))
      _teilnehmerID = Runtime.Check.IsVar(dr("PERSON"))
      _zeitVon = Runtime.Check.IsVar(dr("VON"))
      _zeitBis = Runtime.Check.IsVar(dr("BIS"))
      _notizen = Runtime.Check.IsVar(dr("NOTIZ"))

      Dim kommissionsID As String = Runtime.Check.IsVar(dr("ORGAN"))
      Dim sitzungsDatum As String = Runtime.Check.IsVar(dr("DATUM"))

      ' Me.TeilnehmerID is read here, so _teilnehmerID must already be set above, or an empty
      ' person would be passed.
      _rolleBezeichnung = DB.RolleBezeichnung(kommissionsID, Me.TeilnehmerID, sitzungsDatum, connectString)

      _nachname = Runtime.Check.IsVar(dr("NACHNAME"))
      _vorname = Runtime.Check.IsVar(dr("VORNAME"))

      Dim strItemValue As String
      strItemValue = Runtime.Check.IsVar(dr("ANSATZ1"))
      ' Each amount stays 0 when its text is not numeric. A zero ANSATZ value is looked up again
      ' when the item is saved.
      If Runtime.Check.IsNumeric(strItemValue) Then _ansatz1 = CDbl(strItemValue)
      strItemValue = Runtime.Check.IsVar(dr("ANSATZ2"))
      If Runtime.Check.IsNumeric(strItemValue) Then _ansatz2 = CDbl(strItemValue)
      strItemValue = Runtime.Check.IsVar(dr("MENGE1"))
      If Runtime.Check.IsNumeric(strItemValue) Then _menge1 = CDbl(strItemValue)
      strItemValue = Runtime.Check.IsVar(dr("MENGE2"))
      If Runtime.Check.IsNumeric(strItemValue) Then _menge2 = CDbl(strItemValue)

      ' Only the text 1 marks the participant as present.
      If Runtime.Check.IsVar(dr("ANWESEND")) = "1" Then _anwesend = True

      _mutiertAm = Runtime.Check.IsVar(dr("MDATUM"))
      _mutiertDurch = Runtime.Check.IsVar(dr("BENUTZER"))

    End Sub

    ''' <summary>
    ''' Needs ID and person. Fills the date, rates, times and hours, then updates or inserts the row
    ''' keyed on ID and PERSON.
    ''' </summary>
    Public Function Save(ByVal sitzungsDatum As String, ByVal benutzerID As String, ByVal connectString As String) As String

      If _id.Length = 0 Then Return "ID nicht definiert"
      If _teilnehmerID.Length = 0 Then Return "PERSON nicht definiert"

      ' The date is needed only for the rate lookups below.
      If sitzungsDatum.Length = 0 Then sitzungsDatum = Sitzungen.Datum(_id, connectString)

      If _notizen.Length = 0 Then _notizen = "-"

      ' Only rates still at 0 are fetched, and only when the meeting has an organ. A missing
      ' meeting or an empty ORGAN leaves both rates at 0.
      If _ansatz1 = 0 Or _ansatz2 = 0 Then
        Dim strOrganID As String = Sitzungen.OrganID(_id, connectString)
        If strOrganID.Length Then
          If _ansatz1 = 0 Then _
            _ansatz1 = DB.AnsatzStunde(strOrganID, _teilnehmerID, sitzungsDatum, connectString)
          If _ansatz2 = 0 Then _
            _ansatz2 = DB.AnsatzSeite(strOrganID, _teilnehmerID, sitzungsDatum, connectString)
        End If
      End If

      If _zeitVon.Length = 0 Then _zeitVon = "00:00"
      If _zeitBis.Length = 0 Then _zeitBis = "00:00"

      _zeitVon = Runtime.gFormat.FormatZeit(_zeitVon)
      _zeitBis = Runtime.gFormat.FormatZeit(_zeitBis)
      ' Same clamping as in the meeting save: an end before the start is set to the start.
      If CDate(_zeitVon) > CDate(_zeitBis) Then _
        _zeitBis = _zeitVon
      ' For example, 09:15 to 11:45 gives a Menge1 of 2.5 when none was set.
      If _menge1 = 0 Then
        Dim TS As TimeSpan = CDate(_zeitBis).Subtract(CDate(_zeitVon))
        _menge1 = TS.TotalHours
      End If

      Dim arrWhereCol(1) As String
      Dim arrWhereVal(1) As String
      arrWhereCol(0) = "ID"
      arrWhereCol(1) = "PERSON"
      arrWhereVal(0) = _id
      arrWhereVal(1) = _teilnehmerID

      ' Ten columns, indices 0 to 9, aligned by position with arrVal.
      Dim arrCol(9) As String
      Dim arrVal(9) As String
      arrCol(0) = "ID"
      arrCol(1) = "PERSON"
      arrCol(2) = "ANSATZ1"
      arrCol(3) = "ANSATZ2"
      arrCol(4) = "MENGE1"
      arrCol(5) = "MENGE2"
      arrCol(6) = "VON"
      arrCol(7) = "BIS"
      arrCol(8) = "NOTIZ"
      arrCol(9) = "ANWESEND"

      arrVal(0) = _id
      arrVal(1) = _teilnehmerID
      arrVal(2) = _ansatz1.ToString
      arrVal(3) = _ansatz2.ToString
      arrVal(4) = _menge1.ToString
      arrVal(5) = _menge2.ToString
      arrVal(6) = _zeitVon
      arrVal(7) = _zeitBis
      arrVal(8) = _notizen
      ' Stored as 1 or 0, matching the check in CollectData and the ANWESEND=0 update in Add.
      If _anwesend Then arrVal(9) = "1" Else arrVal(9) = "0"

      Dim strErrMsg As String

      ' The row is looked up by both ID and PERSON, so one person can have only one row per
      ' meeting through this path.
      If Data.Db.RecIsAdded("SitzTeilnehmer", arrWhereCol, arrWhereVal, connectString) Then
        strErrMsg = Data.Db.RecEdit("SitzTeilnehmer", arrCol, arrVal, arrWhereCol, arrWhereVal, benutzerID, connectString)
      Else
        strErrMsg = Data.Db.RecAdd("SitzTeilnehmer", arrCol, arrVal, benutzerID, connectString)
      End If

      Return strErrMsg

    End Function

  End Class

End Class

End Namespace
