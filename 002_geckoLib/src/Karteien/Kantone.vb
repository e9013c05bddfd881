Namespace Karteien
''' <summary>
''' Kantonsarray aufteilen und nur die Kantone darstellen, welche aktiv sind.
''' </summary>
''' <remarks></remarks>
Public Class Kantone
    Public Shared Function GetKantone() As ArrayList
        Dim fa As New ArrayList
        ' The "..." entry comes first as the placeholder, and only the five cantons below are
        ' offered.
        fa.Add(New Runtime.myItems("", "...", ""))
        fa.Add(New Runtime.myItems("BE", "BE", ""))
        fa.Add(New Runtime.myItems("LU", "LU", ""))
        fa.Add(New Runtime.myItems("SZ", "SZ", ""))
        fa.Add(New Runtime.myItems("ZG", "ZG", ""))
        fa.Add(New Runtime.myItems("ZH", "ZH", ""))

        Return fa
    End Function
End Class
End Namespace
