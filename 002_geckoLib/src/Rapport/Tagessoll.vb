' Pairs year and month strings with an hour value, and wraps CollectionBase so items are added and
' read back as that typed class.
Namespace Rapport
Class Tagessoll
    Public Jahr As String
    Public Monat As String
    Public Stunden As Single
End Class
Class TagessollCollection
    Inherits CollectionBase

    Public Sub Add(item As Tagessoll)
        List.Add(item)
    End Sub
    Default Public ReadOnly Property Item(index As Integer) As Tagessoll
        Get
            Return CType(List.Item(index), Tagessoll)
        End Get
    End Property
End Class
End Namespace
