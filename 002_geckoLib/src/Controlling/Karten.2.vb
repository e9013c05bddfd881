' Copies the target (SOLL) values of one booking year to another for every row of that year in
' cfCockpitData. Each source row becomes a Karten.Item for the target year and is stored through
' Item.Save, which edits a matching target row or adds one.
Imports gecko.lib.Data
Imports gecko.lib.Runtime

Namespace Controlling
Partial Public Class Karten
    Public Shared Function CopySollwerte(ByVal fromJahr As String, ByVal toJahr As String, ByVal connectString As String) As String

        ' Both years are checked by prefixing a day and month, so "2023" is tested as
        ' "01.01.2023"; a failing year returns the message before any query runs.
        If Not Check.IsDate("01.01." & fromJahr) Then
            Return "Kein gültiges Buchungsjahr."
        End If
        If Not Check.IsDate("01.01." & toJahr) Then
            Return "Kein gültiges Buchungsjahr."
        End If

        Dim tblTable As DataTable

        'cfCockpitData
        Dim sErr As String = ""

        Dim sSQL As String = "Select CKARTE, CINDIKATOR, ME, SOLL, GEMEINDE From cfCockpitData"
        sSQL &= " Where JAHR='" & Replace(fromJahr, "'", "''") & "'"

        tblTable = gecko.lib.Data.Db.GetDataTable(sSQL, connectString)
        If tblTable IsNot Nothing Then
            For Each rowRecord As DataRow In tblTable.Rows
                ' Rows whose SOLL fails Check.IsDouble are skipped. IST and the twelve monthly
                ' values stay zero, so an edited target row has them reset.
                If Check.IsDouble(rowRecord("SOLL")) Then
                    Dim sollWert As Double = CDbl(rowRecord("SOLL"))
                    Dim objItem As New Karten.Item

                    objItem.BuchJahr = toJahr
                    objItem.Controllingkarte = Check.IsVar(rowRecord("CKARTE"))
                    objItem.Indikator = Check.IsVar(rowRecord("CINDIKATOR"))
                    objItem.Einheit = Check.IsVar(rowRecord("ME"))
                    objItem.Gemeinde = Check.IsVar(rowRecord("GEMEINDE"))
                    objItem.WertIST = 0
                    objItem.WertSoll = sollWert
                    sErr = objItem.Save(False, "SYSTEM", connectString)
                    If sErr.Length <> 0 Then
                        Exit For
                    End If
                End If
            Next
        End If

        Return sErr

    End Function

End Class
End Namespace
