Option Explicit On
Option Strict On
Imports System.Collections
Imports Microsoft.VisualBasic
Imports gecko.runtime
Namespace Karteien
  ''' <summary>
  ''' Links buildings to parcels through rows of the GebKataster table, each row holding a building
  ''' ID (GEBID) and a parcel ID (PARZNR) under its own ID.
  ''' </summary>
  Public Class GebParzelle
        Private Const cTableName As String = "GebKataster"
        ''' <summary>
        ''' Shared by every DataLayer call in this class, so all reads and writes go through the SQL
        ''' Server provider.
        ''' </summary>
        Private Shared pt As DataLayer.ProviderType = DataLayer.ProviderType.sqlServer

        ''' <summary>
        ''' One GebKataster link row; the address is only filled when the item is built from a row
        ''' returned by Items.Read.
        ''' </summary>
        Public Class Item
            Private _id As String = String.Empty
            Private _gebäudeID As String = String.Empty
            Private _parzelleID As String = String.Empty
            Private _objektAdresse As String = ""

            Public Property ID As String
                Get
                    Return _id
                End Get
                Set(ByVal Value As String)
                    _id = Value
                End Set
            End Property
            Public Property GebäudeID As String
                Get
                    Return _gebäudeID
                End Get
                Set(ByVal Value As String)
                    _gebäudeID = Value
                End Set
            End Property
            Public Property ParzelleID As String
                Get
                    Return _parzelleID
                End Get
                Set(ByVal Value As String)
                    _parzelleID = Value
                End Set
            End Property
            Public ReadOnly Property Adresse As String
                Get
                    Return _objektAdresse
                End Get
            End Property

            Public Sub New()
            End Sub
            ''' <summary>
            ''' Expects a row carrying the columns selected in Items.Read; the address joins street
            ''' and house number with one space, so Strasse "Dorfstrasse" and HAUSNR "5" give
            ''' "Dorfstrasse 5".
            ''' </summary>
            Friend Sub New(ByVal dr As DataRow, connectString As String)
                _id = Format.ToString(dr("ID"))
                _gebäudeID = Format.ToString(dr("GEBID"))
                _parzelleID = Format.ToString(dr("PARZNR"))
                _objektAdresse = Format.ToString(dr("Strasse")) & " " & Format.ToString(dr("HAUSNR"))
            End Sub
            ''' <summary>
            ''' Returns a German message for the first empty ID, checked in the order ID, building,
            ''' parcel, without touching the database; otherwise it writes GEBID and PARZNR to the
            ''' row whose ID matches and returns the DataLayer error message.
            ''' </summary>
            Public Function Save(benutzerID As String, ByVal connectString As String) As String
                If _id.Length = 0 Then
                    Return "ID nicht definiert."
                End If
                If _gebäudeID.Length = 0 Then
                    Return "ID Gebäude nicht definiert."
                End If
                If _parzelleID.Length = 0 Then
                    Return "ID Parzelle nicht definiert."
                End If
                ' The key column and the updated columns go as parallel name and value arrays, so
                ' each values entry must line up with its fields entry.
                Dim idField() As String = New String() {"ID"}
                Dim idValue() As String = New String() {_id}
                Dim fields() As String = New String() {"GEBID", "PARZNR"}
                Dim values() As String = New String() {_gebäudeID, _parzelleID}
                Dim res As DataLayer.DbOperationResult = DataLayer.UpdateRow(cTableName, idField, idValue, fields, values, benutzerID, connectString, GebParzelle.pt, False, False)
                Return res.ErrorMessage
            End Function

        End Class
        ''' <summary>
        ''' Add is Friend, so code outside the assembly can only replace entries by index, not
        ''' append them.
        ''' </summary>
        Public Class ItemsCollection
            Inherits CollectionBase
            Default Public Property Item(ByVal index As Integer) As Item
                Get
                    Return CType(List(index), Item)
                End Get
                Set(ByVal value As Item)
                    List(index) = value
                End Set
            End Property
            Friend Function Add(ByVal value As Item) As Integer
                Return (List.Add(value))
            End Function
        End Class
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
            Public Sub New()
                _items = New ItemsCollection
            End Sub
            ''' <summary>
            ''' Filter and sort are pasted into the SQL as raw text, so they must use
            ''' table-qualified column names such as GebKataster.PARZNR. Read appends to the
            ''' existing list without clearing it, so a second call adds the rows again.
            ''' </summary>
            Public Sub Read(filterExpression As String, sortExpression As String, connectString As String)
                Dim dt As DataTable
                Dim sort As String = sortExpression
                ' With no sort given, rows come ordered by parcel ID.
                If sort.Length = 0 Then sort = "GebKataster.PARZNR"
                Dim sql As String = "SELECT "
                sql &= "GebKataster.ID"
                sql &= ", GebKataster.GEBID"
                sql &= ", GebKataster.PARZNR"
                ' The alias Strasse is the column name the Item row constructor reads for the
                ' street.
                sql &= ", Parzelle.BEZ As Strasse"
                sql &= ", Parzelle.HAUSNR"
                sql &= ", Gebaeude.EGID"
                sql &= ", Gebaeude.GEBNR"
                sql &= ", Gebaeude.GBEZ"
                sql &= ", Gebaeude.PARZNR As MAINPARZ"
                sql &= " FROM GebKataster"
                ' Inner joins drop any link row whose parcel or building has no matching record,
                ' so those links never appear in the list.
                sql &= " INNER JOIN Parzelle ON (GebKataster.PARZNR=Parzelle.ID)"
                sql &= " INNER JOIN Gebaeude ON (GebKataster.GEBID=Gebaeude.ID)"
                ' An empty filter omits the WHERE clause and reads every link.
                If filterExpression.Length <> 0 Then
                    sql &= " WHERE " & filterExpression
                End If
                sql &= " ORDER BY " & sort
                dt = DataLayer.GetData(sql, Nothing, connectString, GebParzelle.pt, "", Nothing)
                ' When GetData returns Nothing, the list is left as it was.
                If Not dt Is Nothing Then
                    Dim dr As DataRow
                    Dim newItem As Item
                    For Each dr In dt.Rows
                        newItem = New Item(dr, connectString)
                        List.Add(newItem)
                    Next
                End If
            End Sub
        End Class
        ''' <summary>
        ''' Column names of GebKataster; the private Dummy field is there because a VB Structure
        ''' must declare at least one instance member.
        ''' </summary>
        Public Structure DefTbl
            Private Dummy As String
            Public Const ID As String = "ID"
            Public Const GEBID As String = "GEBID"
            Public Const PARZNR As String = "PARZNR"
            Public Const BENUTZER As String = "BENUTZER"
            Public Const MDATUM As String = "MDATUM"
        End Structure

    ''' <summary>
    ''' Returns only the two link columns of every row, with no filter, join or ordering.
    ''' </summary>
    Public Shared Function ToTable(connectString As String) As DataTable
        Dim sql As String
        Dim dt As DataTable

        sql = "SELECT GEBID, PARZNR FROM GebKataster"
        dt = DataLayer.GetData(sql, Nothing, connectString, pt, "", Nothing)
        Return dt
    End Function
    ''' <summary>
    ''' Matches on the building and parcel pair together, not on the row ID.
    ''' </summary>
    Public Shared Function IsExisting(gebäudeID As String, parzelleID As String, connectString As String) As Boolean
        Dim idField() As String = New String() {"GEBID", _
                                                "PARZNR"}
        Dim idValue() As String = New String() {gebäudeID, parzelleID}

        Return DataLayer.RowIsAdded(cTableName, idField, idValue, connectString, pt, True)
    End Function


    ''' <summary>
    ''' An empty ID returns a message without any database call; otherwise the row with that ID is
    ''' deleted and the DataLayer error message is passed back.
    ''' </summary>
    Public Shared Function Delete(itemID As String, connectString As String) As String
        If itemID.Length = 0 Then
            Return "GebKataster: ID nicht definiert"
        End If
        Dim idField() As String = New String() {DefTbl.ID}
        Dim idValue() As String = New String() {itemID}
        Dim s As DataLayer.DbOperationResult

        s = DataLayer.DeleteRow(cTableName, idField, idValue, connectString, pt)
        Return s.ErrorMessage
    End Function
End Class
End Namespace
