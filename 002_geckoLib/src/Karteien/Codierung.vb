' Builds a new list on each call, holding six text-encoding choices in fixed order, each as a
' myItems entry with a code and a display name.
Namespace Karteien
Public Class Codierung
    Public Shared Function GetCodes() As System.Collections.ArrayList
        Dim al As New System.Collections.ArrayList

        ' The empty code comes first and is paired with the Windows default label.
        al.Add(New Runtime.myItems("", "Windows Default", ""))
        al.Add(New Runtime.myItems("UTF7", "UTF-7", ""))
        al.Add(New Runtime.myItems("UTF8", "UTF-8", ""))
        al.Add(New Runtime.myItems("UTF16", "UTF-16", ""))
        al.Add(New Runtime.myItems("ANSI", "ANSI Latin-1", ""))
        al.Add(New Runtime.myItems("ASCII", "US-ASCII", ""))

        Return al
    End Function
End Class
End Namespace
