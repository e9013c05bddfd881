' Computes an average of the monthly actual values stored in cfCockpitData for one card, indicator
' and year.
Imports gecko.lib.Data
Imports gecko.lib.Runtime

Namespace Controlling
Partial Public Class Karten
    Public Shared Function IstWert(ByVal pKarteID As String, ByVal pIndikatorID As String, ByVal pJahr As String, ByVal pIncludeNullWerte As Boolean, ByVal connectString As String) As Double

        Dim iCounter As Integer
        Dim objTable As DataTable
        Dim sSQL As String
        Dim objValue As Object

        ' The function's return variable starts at zero, which is the result when the query fails
        ' or no month is counted.
        IstWert = 0

        sSQL = "Select MONAT01, MONAT02, MONAT03, MONAT04, MONAT05, MONAT06, MONAT07,"
        sSQL &= " MONAT08, MONAT09, MONAT10, MONAT11, MONAT12"
        sSQL &= " From cfCockpitData"
        sSQL &= " Where CKARTE='" & Replace(pKarteID, "'", "''") & "'"
        sSQL &= " And CINDIKATOR='" & Replace(pIndikatorID, "'", "''") & "'"
        sSQL &= " And JAHR='" & Replace(pJahr, "'", "''") & "'"

        objTable = gecko.lib.Data.Db.GetDataTable(sSQL, connectString)
        If objTable IsNot Nothing Then
            iCounter = 0
            For Each objRow As DataRow In objTable.Rows
                ' Columns MONAT01 to MONAT12 are read by building the padded name, e.g. i = 3
                ' gives MONAT03; all matching rows add to one sum and one count.
                For i As Integer = 1 To 12
                    objValue = objRow("MONAT" & i.ToString.PadLeft(2, "0"c))
                    If Check.IsDouble(objValue) Then
                        IstWert += CDbl(objValue)
                        ' Zeros always enter the sum but only count when pIncludeNullWerte is set:
                        ' months 10, 0 and 20 give 30/3 = 10 with it and 30/2 = 15 without it.
                        If pIncludeNullWerte Then
                            iCounter += 1
                        Else
                            If CDbl(objValue) <> 0 Then iCounter += 1
                        End If
                    End If
                Next
            Next
            ' A non-zero count converts to True, so division happens only when at least one month
            ' was counted.
            If iCounter Then
                IstWert /= iCounter
            End If
        End If

    End Function

End Class
End Namespace
