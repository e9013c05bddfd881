Imports gecko.runtime


Namespace Registerkontrolle
Partial Public Class Notizen

    ''' <summary>
    ''' Loads the notes of a single module into List. The module code is fixed at construction and
    ''' applied to every Read.
    ''' </summary>
    Public Class Items
        Private _modul As String
        Private _items As New ItemsCollection

        Public Property List() As ItemsCollection
            Get
                Return _items
            End Get
            Set(ByVal Value As ItemsCollection)
                _items = Value
            End Set
        End Property

        Public Sub New(ByVal modulID As String)
            _modul = modulID
        End Sub

        ''' <summary>
        ''' filterExpression is appended verbatim after AND, so it must be valid SQL over the Notiz
        ''' columns. An empty sortExpression falls back to DATSORT.
        ''' </summary>
        Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)
            Dim strSort As String = sortExpression
            If strSort.Length = 0 Then strSort = DefTbl.DATSORT

            Dim strSql As String = "SELECT * FROM " & cTableName

            strSql += " WHERE " & DefTbl.MODUL & "='" & Replace(_modul, "'", "''") & "'"

            If filterExpression.Length <> 0 Then
                strSql += " AND " & filterExpression
            End If

            strSql += " ORDER BY " & strSort

            Dim aDt As DataTable = DataLayer.GetData(strSql, Nothing, connectString, pt, "", Nothing)

            If Not aDt Is Nothing Then
                Dim aDr As DataRow
                ' Rows are appended to the existing List without clearing it, so a second Read on
                ' the same instance holds the items of both queries.
                For Each aDr In aDt.Rows
                    Dim aItem As New Item(aDr)
                    List.Add(aItem)
                Next
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Typed wrapper over CollectionBase. Add is Friend, so only this assembly can append items,
    ''' while the indexer setter stays public.
    ''' </summary>
    Public Class ItemsCollection
        Inherits CollectionBase

        Default Public Property Item(ByVal index As Int32) As Item

            Get
                Return CType(MyBase.List(index), Item)
            End Get

            Set(ByVal Value As Item)
                MyBase.List(index) = Value
            End Set

        End Property

        Friend Function Add(ByVal value As Item) As Int32
            Return (MyBase.List.Add(value))
        End Function
    End Class
End Class
End Namespace
