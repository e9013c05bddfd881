Namespace Runtime
''' <summary>
''' Item für ListBox/Combobox welches für den Text die Bezeichnung und für den Val die ID enthält
''' </summary>
''' <remarks></remarks>
Public Class myItems
    Private _id As String
    Private _nr As Integer
    Private _bezeichnung As String
    Private _parent As String
    ''' <summary> Item mit ID als String </summary>
    ''' <remarks></remarks>
    Sub New(ByVal strID As String, ByVal strBEZ As String, Optional parentName As String = "")
        _id = strID
        _bezeichnung = strBEZ
        _parent = parentName
    End Sub
    ''' <summary> Item mit ID als Integer </summary>
    ''' <remarks></remarks>
    Sub New(ByVal nr As Integer, ByVal strBEZ As String, Optional parentName As String = "")
        _id = nr.ToString
        _nr = nr
        _bezeichnung = strBEZ
        _parent = parentName
    End Sub
    Public ReadOnly Property strID() As String
        Get
            strID = _id
        End Get
    End Property
    Public ReadOnly Property strNR() As Integer
        Get
            strNR = _nr
        End Get
    End Property
    Public ReadOnly Property strBEZ() As String
        Get
            strBEZ = _bezeichnung
        End Get
    End Property
    Public ReadOnly Property strParentName() As String
        Get
            strParentName = _parent
        End Get
    End Property
End Class
End Namespace
