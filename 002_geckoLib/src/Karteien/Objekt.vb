Imports System.Data
Imports System.Data.SqlClient

Imports gecko.lib.Data
Imports gecko.lib.Utils.Misc

Namespace Karteien
Public Class Objekt

#Region " Definition Tabelle"
Private Const cTableName As String = "Objekt"

''' <summary>
''' Holds column names as constants; the dummy field is there because a Visual Basic Structure must
''' declare at least one instance member. The constant VERANTW1 maps to the column "VERANTW".
''' </summary>
Structure DefTbl
  Dim dummy As String

  Const ID As String = "ID"
  Const GRUPPE As String = "GRUPPE"
  Const VERANTW1 As String = "VERANTW"
  Const HAUSWARTUNG As String = "HAUSWARTUNG"
  Const BAUHERR_ID As String = "BAUHERR_ID"
  Const ARCHITEKT_ID As String = "ARCHITEKT_ID"

End Structure
#End Region

  ''' <summary>
  ''' One building-detail record from the GebDetail table: Items.Read builds it from a DataRow
  ''' through the Friend constructor, and SaveSchatzung writes its estimate and fee fields back.
  ''' </summary>
  Public Class Item

#Region " lokale Felder"
    Private _gebäudeID As String
    Private _mutiertDurch As String
    Private _mutiertAm As String
    Private _gvzDatum As String
    Private _gvzSchatzung As Int64
    Private _gvzBasiswert As Int64
    Private _gvzVsSumme As Int64
    Private _gvzNotiz As String
    Private _gebührWasser As Integer
    Private _gebührKehrichtWohn As Integer
    Private _gebührKehrichtGewerbe As Integer
    Private _gebührNotiz As String
#End Region

#Region " Property Methoden"
    Public Property GebäudeID() As String
      Get
        Return _gebäudeID
      End Get
      Set(ByVal Value As String)
        _gebäudeID = Value
      End Set
    End Property

#Region " GVZ"
    Public Property GVZ_Datum() As String
      Get
        GVZ_Datum = _gvzDatum
      End Get
      Set(ByVal Value As String)
        _gvzDatum = Value
      End Set
    End Property


    Public Property GVZ_Notizen() As String
      Get
        GVZ_Notizen = _gvzNotiz
      End Get
      Set(ByVal Value As String)
        _gvzNotiz = Value
      End Set
    End Property

    Public Property GVZ_Schätzwert() As Int64
      Get
        GVZ_Schätzwert = _gvzSchatzung
      End Get
      Set(ByVal Value As Int64)
        _gvzSchatzung = Value
      End Set
    End Property

    Public Property GVZ_Basiswert() As Int64
      Get
        GVZ_Basiswert = _gvzBasiswert
      End Get
      Set(ByVal Value As Int64)
        _gvzBasiswert = Value
      End Set
    End Property

    Public Property GVZ_Versicherungssumme() As Int64
      Get
        GVZ_Versicherungssumme = _gvzVsSumme
      End Get
      Set(ByVal Value As Int64)
        _gvzVsSumme = Value
      End Set
    End Property
#End Region

#Region " Gebühr"
    Public Property GebührNotizen() As String
      Get
        GebührNotizen = _gebührNotiz
      End Get
      Set(ByVal Value As String)
        _gebührNotiz = Value
      End Set
    End Property

    Public Property GebührEinheitenWasser() As Integer
      Get
        GebührEinheitenWasser = _gebührWasser
      End Get
      Set(ByVal Value As Integer)
        _gebührWasser = Value
      End Set
    End Property


    Public Property GebührEinheitenKehrichtWohnungen() As Integer
      Get
        GebührEinheitenKehrichtWohnungen = _gebührKehrichtWohn
      End Get
      Set(ByVal Value As Integer)
        _gebührKehrichtWohn = Value
      End Set
    End Property


    Public Property GebührEinheitenKehrichtGewerbe() As Integer
      Get
        GebührEinheitenKehrichtGewerbe = _gebührKehrichtGewerbe
      End Get
      Set(ByVal Value As Integer)
        _gebührKehrichtGewerbe = Value
      End Set
    End Property

#End Region

    ''' <summary>
    ''' Joins the change date and the user with " - "; when neither column had a value the result is
    ''' " - ".
    ''' </summary>
    Public ReadOnly Property LastMutation() As String
      Get
        LastMutation = _mutiertAm & " - " & _mutiertDurch
      End Get
    End Property

#End Region

#Region " new"
    ''' <summary>
    ''' Strings start as "" rather than Nothing, so SaveSchatzung can read _gebäudeID.Length without
    ''' a NullReferenceException.
    ''' </summary>
    Public Sub New()
      _gebäudeID = ""
      _mutiertDurch = ""
      _mutiertAm = ""

      _gvzDatum = ""
      _gvzSchatzung = 0
      _gvzBasiswert = 0
      _gvzVsSumme = 0
      _gvzNotiz = ""

      _gebührWasser = 0
      _gebührKehrichtWohn = 0
      _gebührKehrichtGewerbe = 0
      _gebührNotiz = ""

    End Sub

    ''' <summary>
    ''' Only code in this assembly can build an Item from a row, and Items.Read does so for each row
    ''' it loads.
    ''' </summary>
    Friend Sub New(ByVal dr As DataRow, ByVal connectString As String)
      MyBase.New()

      _gebäudeID = ""
      _mutiertDurch = ""
      _mutiertAm = ""

      _gvzDatum = ""
      _gvzSchatzung = 0
      _gvzBasiswert = 0
      _gvzVsSumme = 0
      _gvzNotiz = ""

      _gebührWasser = 0
      _gebührKehrichtWohn = 0
      _gebührKehrichtGewerbe = 0
      _gebührNotiz = ""

      ' The defaults must be set before this call, because CollectData assigns the numeric fields
      ' only when the column value is numeric; otherwise they stay 0.
      CollectData(dr, connectString)
    End Sub
#End Region

#Region " Get Daten"
    ''' <summary>
    ''' Reads the named columns from the row; the DataRow indexer throws ArgumentException if the
    ''' row lacks any of them.
    ''' </summary>
    Private Sub CollectData(ByVal dr As DataRow, ByVal connectString As String)

      Dim s As String

#Region "GVZ Felder"
      _gebäudeID = gecko.lib.Runtime.Check.IsVar(dr("GEBID"))
      _gvzDatum = gecko.lib.Runtime.Check.IsVar(dr("GVZ_DATUM"))
      _gvzNotiz = gecko.lib.Runtime.Check.IsVar(dr("GVZ_NOTIZ"))

      ' The value is first taken as a string and converted only after Check.IsNumeric accepts it;
      ' otherwise the field keeps 0.
      s = gecko.lib.Runtime.Check.IsVar(dr("GVZ_SCHATZUNG"))
      If gecko.lib.Runtime.Check.IsNumeric(s) Then
        _gvzSchatzung = CLng(s)
      End If

      s = gecko.lib.Runtime.Check.IsVar(dr("GVZ_BASISWERT"))
      If gecko.lib.Runtime.Check.IsNumeric(s) Then
        _gvzBasiswert = CLng(s)
      End If

      s = gecko.lib.Runtime.Check.IsVar(dr("GVZ_VSSUMME"))
      If gecko.lib.Runtime.Check.IsNumeric(s) Then
        _gvzVsSumme = CLng(s)
      End If
#End Region

#Region "Gebr Felder"
      ' If Check.IsNumeric accepts a value beyond the Integer range, for example "3000000000",
      ' CInt raises an OverflowException and construction fails.
      s = gecko.lib.Runtime.Check.IsVar(dr("GEBR_WASSER"))
      If gecko.lib.Runtime.Check.IsNumeric(s) Then
        _gebührWasser = CInt(s)
      End If
      ' GEBR_KEHRICHT1 feeds the residential units and GEBR_KEHRICHT2 the commercial units.
      s = gecko.lib.Runtime.Check.IsVar(dr("GEBR_KEHRICHT1"))
      If gecko.lib.Runtime.Check.IsNumeric(s) Then
        _gebührKehrichtWohn = CInt(s)
      End If
      s = gecko.lib.Runtime.Check.IsVar(dr("GEBR_KEHRICHT2"))
      If gecko.lib.Runtime.Check.IsNumeric(s) Then
        _gebührKehrichtGewerbe = CInt(s)
      End If
      _gebührNotiz = gecko.lib.Runtime.Check.IsVar(dr("GEBR_NOTIZ"))
#End Region

      ' These two columns are read only for LastMutation; SaveSchatzung does not write them.
      _mutiertAm = gecko.lib.Runtime.Check.IsVar(dr("MDATUM"))
      _mutiertDurch = gecko.lib.Runtime.Check.IsVar(dr("BENUTZER"))

    End Sub
#End Region

#Region " Schritzungsjournal speichern"
    ''' <summary>
    ''' Passes parallel arrays of column names and values to Db.RecEdit for the GebDetail row
    ''' matched by GEBID. It returns RecEdit's result string, or a message when no building ID is
    ''' set.
    ''' </summary>
    Public Function SaveSchatzung(ByVal benutzerID As String, ByVal connectString As String) As String

      Dim ret As String
      Dim criteriaFields(), criteriaContent(), updateFields(), updateContent() As String

      ' GEBID is the only criterion, so without it no row can be addressed.
      If _gebäudeID.Length = 0 Then Return "ID Gebäude nicht definiert."

      ReDim criteriaFields(0)
      criteriaFields(0) = "GEBID"
      ReDim criteriaContent(0)
      criteriaContent(0) = _gebäudeID

      ' A bound of 9 gives ten slots (0 to 9). Both arrays must keep the same length and index
      ' order, so adding a column means raising both bounds and filling the same index in each.
      ReDim updateFields(9)
      ReDim updateContent(9)

      updateFields(0) = "GEBID"
      updateFields(1) = "GVZ_DATUM"
      updateFields(2) = "GVZ_SCHATZUNG"
      updateFields(3) = "GVZ_BASISWERT"
      updateFields(4) = "GVZ_VSSUMME"
      updateFields(5) = "GVZ_NOTIZ"
      updateFields(6) = "GEBR_WASSER"
      updateFields(7) = "GEBR_KEHRICHT1"
      updateFields(8) = "GEBR_KEHRICHT2"
      updateFields(9) = "GEBR_NOTIZ"

      updateContent(0) = _gebäudeID
      updateContent(1) = _gvzDatum
      ' Numbers are sent as text. A column that was not numeric on load is written back as "0".
      updateContent(2) = _gvzSchatzung.ToString
      updateContent(3) = _gvzBasiswert.ToString
      updateContent(4) = _gvzVsSumme.ToString
      updateContent(5) = _gvzNotiz
      updateContent(6) = _gebührWasser.ToString
      updateContent(7) = _gebührKehrichtWohn.ToString
      updateContent(8) = _gebührKehrichtGewerbe.ToString
      updateContent(9) = _gebührNotiz

      ret = gecko.lib.Data.Db.RecEdit("GebDetail", updateFields, updateContent, criteriaFields, criteriaContent, benutzerID, connectString, False)

      Return ret
    End Function
#End Region

  End Class

#Region " Collection"
  ''' <summary>
  ''' Wraps an ItemsCollection and fills it from GebDetail through Read.
  ''' </summary>
  Public Class Items

    Private _items As ItemsCollection

    Public Property List() As ItemsCollection
      Get
        Return _items
      End Get
      Set(ByVal Value As ItemsCollection)
        _items = Value
      End Set
    End Property



    ''' <summary>
    ''' Starts with an empty collection, so Read can add without a null check. Read never clears it,
    ''' so a second call appends.
    ''' </summary>
    Public Sub New()
      _items = New ItemsCollection()
    End Sub

    ''' <summary>
    ''' Daten einlesen
    ''' </summary>
    ''' <param name="filterExpression">der Filter  </param>
    ''' <param name="sortExpression">das Sort</param>
    Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)

      Dim sql As String
      Dim dt As DataTable

      ' Rows with LC = 'J' are always excluded. The filter is appended verbatim after "And" and
      ' the sort after "ORDER BY". For example, filter "GEBID='5'" and sort "GEBID" give "SELECT *
      ' FROM GebDetail WHERE LC<>'J' And GEBID='5' ORDER BY GEBID".
      sql = "SELECT *"
      sql = sql & " FROM GebDetail"
      sql = sql & " WHERE LC<>'J'"

      ' Pass "" to skip either clause; Nothing would throw a NullReferenceException at .Length.
      If filterExpression.Length <> 0 Then
        sql = sql & " And " & filterExpression
      End If

      If sortExpression.Length <> 0 Then
        sql = sql & " ORDER BY " & sortExpression
      End If

      ' GetDataTable may return Nothing, and the check below then leaves the list unchanged.
      dt = gecko.lib.Data.Db.GetDataTable(sql, connectString, gecko.lib.Data.Db.ConnectionType.Missing)

      Dim dr As DataRow
      Dim Obj As Objekt.Item
      If Not dt Is Nothing Then
        '/// Objekt laden
        For Each dr In dt.Rows
          Obj = New Objekt.Item(dr, connectString)
          List.Add(Obj)
        Next
      End If
    End Sub

  End Class

  ''' <summary>
  ''' A typed list over CollectionBase. The indexer casts each stored element back to Objekt.Item.
  ''' Add is Friend, so only this assembly can add entries, while the indexer setter is public.
  ''' </summary>
  Public Class ItemsCollection
    Inherits CollectionBase
    Public Sub New()

    End Sub

    ''' <summary>
    ''' An index outside 0 to Count-1 raises an ArgumentOutOfRangeException from the underlying
    ''' list.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As Objekt.Item
      Get
        Return CType(Me.List(index), Objekt.Item)
      End Get
      Set(ByVal Value As Objekt.Item)
        Me.List(index) = Value
      End Set
    End Property

    Friend Function Add(ByVal value As Objekt.Item) As Integer
      ' Returns the zero-based position of the new entry.
      Return (Me.List.Add(value))
    End Function

  End Class

#End Region


End Class

End Namespace
