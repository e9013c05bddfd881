' Supplies query text only; callers must execute the returned string themselves.
Namespace Policenverwaltung
Public Class Sql


    Public Sub New()

    End Sub


    Public Shared Function GpisInterneInfos() As String

        Dim sqlText As String
        sqlText = "Select Adresse.BEZ1, Adresse.ORT, Notiz.ID, Notiz.DATUM,"
        sqlText &= " Notiz.NOTIZ, Notiz.BENUTZER"
        sqlText &= " From Notiz, Adresse"
        ' The comma join plus this ID match acts as an inner join, so notes without a matching
        ' address are dropped.
        sqlText &= " Where Notiz.ID = Adresse.ID"
        sqlText &= " And Notiz.MODUL='GPIS'"
        sqlText &= " And Notiz.GRUPPE='AdrNotiz'"

        Return sqlText

    End Function

End Class
End Namespace
