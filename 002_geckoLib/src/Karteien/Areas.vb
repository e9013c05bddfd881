' Reads and writes the Portal_Areas table, where a row with LC set to 'J' counts as deleted. The
' shared helpers return the active areas as a DataTable or as an ArrayList of myItems, test
' whether an ID is active, and soft-delete by setting LC. Item maps one row through the DefTbl
' column names and saves ID, BEZ and DEFAREA. Items.Read fills an ItemsCollection of Item objects
' from a WHERE and an ORDER BY that the caller supplies.
Imports gecko.lib.Runtime
Imports gecko.lib.Data


Namespace Karteien
''' <summary>
''' Diese Klasse dient dem Zugriff auf die Tabelle Portal_Areas.
''' </summary>
''' <remarks></remarks>
Public Class Areas
  Private Const cTableName As String = "Portal_Areas"

  ''' <summary>
  ''' Rows with LC='J' are excluded. With pSetDefaultMandantFirst, DEFAREA is sorted descending so
  ''' '1' rows come before '0' rows, and rows are then ordered by ID.
  ''' </summary>
  Public Shared Function GetItems(connectString As String, Optional pSetDefaultMandantFirst As Boolean = False) As DataTable
    Dim aTable As DataTable
    Dim strSql As String

    strSql = "Select ID, BEZ From Portal_Areas"
    strSql &= " Where LC<>'J'"
    If pSetDefaultMandantFirst Then
      strSql &= " Order By DEFAREA Desc, ID"
    Else
      strSql &= " Order By ID"
    End If
    aTable = Db.GetDataTable(strSql, connectString, Db.ConnectionType.Missing)

    Return aTable
  End Function
  ''' <summary>
  ''' Gib arraylist(myItems(ID,BEZ)) zurück.
  ''' </summary>
  ''' <param name="connectString"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function GetAreas(connectString As String, Optional pSetDefaultMandantFirst As Boolean = False) As ArrayList
    ' Each row becomes a myItems with ID, BEZ and an empty third value. A Nothing table gives an
    ' empty list, not Nothing.
    Dim aList As ArrayList = New ArrayList()
    Dim aTable As DataTable = GetItems(connectString, pSetDefaultMandantFirst)
    If Not aTable Is Nothing Then
      For Each mR As DataRow In aTable.Rows
        aList.Add(New myItems(Check.IsVar(mR("ID")),
                              Check.IsVar(mR("BEZ")), ""))
      Next
    End If
    Return aList
  End Function

  ''' <summary>
  ''' Holds one area. DEFAREA is stored as the string '1' or '0' and exposed as a Boolean.
  ''' </summary>
  Public Class Item
    Private _id As String
    Private _bezeichnung As String
    Private _defArea As String
    Private _mutiertAm As String
    Private _mutiertDurch As String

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
    ''' <summary>
    ''' Only exactly '1' reads as True; any other stored value, including empty, reads as False. The
    ''' setter writes only '1' or '0'.
    ''' </summary>
    Public Property DefaultArea As Boolean
      Get
        If _defArea = "1" Then
          Return True
        End If
        Return False
      End Get
      Set(value As Boolean)
        _defArea = "0"
        If value Then
          _defArea = "1"
        End If
      End Set
    End Property
    ''' <summary>
    ''' MutiertAm and MutiertDurch are filled only from a DataRow, and Save does not write them.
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

    Public Sub New()
      _id = String.Empty
      _bezeichnung = String.Empty
      _defArea = "0"
    End Sub
    ''' <summary>
    ''' Defaults are set before CollectData. The row must contain all five DefTbl columns, because
    ''' reading a missing column by name throws.
    ''' </summary>
    Public Sub New(dr As DataRow)
      _id = String.Empty
      _bezeichnung = String.Empty
      _defArea = "0"
      CollectData(dr)
    End Sub
    Private Sub CollectData(dr As DataRow)
      _id = Check.IsVar(dr(Areas.DefTbl.ID))
      _bezeichnung = Check.IsVar(dr(Areas.DefTbl.BEZ))
      _defArea = Check.IsVar(dr(Areas.DefTbl.DEFAREA))
      _mutiertAm = Check.IsVar(dr(Areas.DefTbl.MDATUM))
      _mutiertDurch = Check.IsVar(dr(Areas.DefTbl.BENUTZER))
    End Sub
    ''' <summary>
    ''' Keyed on ID alone: if a row with this ID exists, BEZ and DEFAREA are updated; otherwise a
    ''' row with ID, BEZ and DEFAREA is added. An empty _defArea, possible after CollectData, is
    ''' stored as '0'.
    ''' </summary>
    Public Function Save(benutzerID As String, connectString As String) As String
      If ID.Length = 0 Then
        Return "ID nicht definiert"
      End If
      If _defArea.Length = 0 Then
        _defArea = "0"
      End If
      Dim retCd As String
      Dim recWhr(0) As String
      Dim recVal(0) As String
      recWhr(0) = "ID"
      recVal(0) = ID
      Dim idWhr(2) As String
      Dim idVal(2) As String
      idWhr(0) = "ID"
      idWhr(1) = "BEZ"
      idWhr(2) = "DEFAREA"
      idVal(0) = ID
      idVal(1) = Bezeichnung
      idVal(2) = _defArea
      If Db.RecIsAdded(cTableName, recWhr, recVal, connectString, Nothing) Then
        retCd = Db.RecEdit(cTableName, idWhr, idVal, recWhr, recVal, benutzerID, connectString, False)
      Else
        retCd = Db.RecAdd(cTableName, idWhr, idVal, benutzerID, connectString, False)
      End If
      Return retCd
    End Function
  End Class
  Public Class Items
    Public Property List As Areas.ItemsCollection
    Public Sub New()
      List = New Areas.ItemsCollection()
    End Sub
    ''' <summary>
    ''' The filter and sort strings are appended as raw SQL after WHERE and ORDER BY. Unlike
    ''' GetItems, soft-deleted rows are included unless the filter excludes them. Rows are appended
    ''' to List, so a second Read adds to the earlier results.
    ''' </summary>
    Public Sub Read(filterExpression As String, sortExpression As String, connectString As String)
      Dim strSql As String = "SELECT * FROM Portal_Areas"
      If filterExpression.Length <> 0 Then
        strSql &= " WHERE " & filterExpression
      End If
      If sortExpression.Length <> 0 Then
        strSql &= " ORDER BY " & sortExpression
      End If
      Dim dt As DataTable = Db.GetDataTable(strSql, connectString, Db.ConnectionType.Missing)
      If Not dt Is Nothing Then
        For Each mR As DataRow In dt.Rows
          Dim Item As Areas.Item = New Areas.Item(mR)
          List.Add(Item)
        Next
      End If
    End Sub
  End Class

  ''' <summary>
  ''' Indiziert Arealist(Item).
  ''' </summary>
  ''' <remarks></remarks>
  Public Class ItemsCollection
    Inherits System.Collections.CollectionBase
    Default Public Property Item(index As Integer) As Areas.Item
      Get
        Return CType(List(index), Areas.Item)
      End Get
      Set(ByVal value As Areas.Item)
        List(index) = value
      End Set
    End Property

    ''' <summary>
    ''' Declared Friend, so only code in the same assembly can add items. It returns the index of
    ''' the new entry.
    ''' </summary>
    Friend Function Add(value As Areas.Item) As Integer
      Return (List.Add(value))
    End Function
  End Class

  ''' <summary>
  ''' Looks up the ID among rows whose LC is not 'J'. Returns True when LoadDataArray returns at
  ''' least one entry, and False when it returns Nothing or an empty list.
  ''' </summary>
  Public Shared ReadOnly Property IsExisting(strID As String, connectString As String) As Boolean
    Get
      Dim aList As ArrayList
      Dim strSql As String

      strSql = "Select LC From Portal_Areas"
      strSql &= " Where ID='" & Replace(strID, "'", "''") & "'"
      strSql &= " And LC<>'J'"
      IsExisting = False
      aList = Db.LoadDataArray(strSql, connectString)
      If Not aList Is Nothing Then
        If aList.Count <> 0 Then
          IsExisting = True
        End If
      End If
    End Get
  End Property
  ''' <summary>
  ''' Soft-deletes by setting LC to 'J' instead of removing the row. Element 0 of the result is a
  ''' user message and element 1 the database error; both are empty on success.
  ''' </summary>
  Public Shared Function Delete(strID As String, connectString As String) As String()
    Dim retCd As String
    Dim rcSet(1) As String
    Dim strSql As String

    rcSet(0) = ""
    rcSet(1) = ""
    If strID.Length = 0 Then
      rcSet(0) = "ID nicht definiert"
      Return rcSet
    End If
    strSql = "Update Portal_Areas"
    strSql &= " Set LC='J'"
    strSql &= " Where ID='" & Replace(strID, "'", "''") & "'"
    retCd = Db.DbsExecuteNoneQuery(strSql, connectString)
    If retCd.Length <> 0 Then
      rcSet(0) = strID & " konnte in der Datenbank nicht gelöscht werden."
      rcSet(1) = retCd
    End If
    Return rcSet
  End Function
  ''' <summary>
  ''' Column names used by Item.CollectData. The private Dummy field is needed because a VB
  ''' structure must have at least one instance member, and constants do not count.
  ''' </summary>
  Public Structure DefTbl
    Private Dummy As String
    Public Const ID As String = "ID"
    Public Const BEZ As String = "BEZ"
    Public Const DEFAREA As String = "DEFAREA"
    Public Const BENUTZER As String = "BENUTZER"
    Public Const MDATUM As String = "MDATUM"
  End Structure
End Class
End Namespace
