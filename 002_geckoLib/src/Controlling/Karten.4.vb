' Deletes a card's data from Meldung, cfCockpitData, cfCockpitZeile and its QINDIKATOR entries in
' MyInternCode, and optionally its QKARTE master entry. The first non-empty error text is returned
' at once, leaving later tables untouched.
Imports gecko.lib.Data
Imports gecko.lib.Runtime

Namespace Controlling
Partial Public Class Karten
    Public Shared Function Delete(ByVal pKarteID As String, ByVal pDeleteStammsatz As Boolean, ByVal connectString As String) As String

        Dim sErr As String
        Dim sSQL As String

        'Meldungen
        If gecko.lib.Data.Db.DbTableExists("Meldung", connectString) Then
            sSQL = "DELETE FROM Meldung"
            sSQL &= " Where KARTE='" & Replace(pKarteID, "'", "''") & "'"
            sErr = Db.DbsExecuteNoneQuery(sSQL, connectString)
            If sErr.Length <> 0 Then
                Return sErr
            End If
        End If

        'Meldung an Nutzdaten (cfCockpitData)
        If gecko.lib.Data.Db.DbTableExists(cTableName, connectString) Then
            sSQL = "DELETE FROM cfCockpitData"
            sSQL &= " Where CKARTE='" & Replace(pKarteID, "'", "''") & "'"
            sErr = Db.DbsExecuteNoneQuery(sSQL, connectString)
            If sErr.Length <> 0 Then
                Return sErr
            End If
        End If

        If gecko.lib.Data.Db.DbTableExists("cfCockpitZeile", connectString) Then
            sSQL = "DELETE FROM cfCockpitZeile"
            sSQL &= " Where CKARTE='" & Replace(pKarteID, "'", "''") & "'"
            sErr = Db.DbsExecuteNoneQuery(sSQL, connectString)
            If sErr.Length <> 0 Then
                Return sErr
            End If
        End If

        'Indikatoren (Entitäten):
        sSQL = "DELETE FROM MyInternCode"
        ' Indicators are stored in MyInternCode under group QINDIKATOR with the owning card in
        ' OPTION1; unlike the steps above, this delete runs without a table-existence check.
        sSQL &= " Where GRUPPE='QINDIKATOR'"
        sSQL &= " And OPTION1='" & Replace(pKarteID, "'", "''") & "'"
        sErr = Db.DbsExecuteNoneQuery(sSQL, connectString)
        If sErr.Length <> 0 Then
            Return sErr
        End If

        'Stammsatz: 
        If pDeleteStammsatz Then
            ' The card itself is the QKARTE entry whose ID is the card ID; when pDeleteStammsatz
            ' is False, the indicator delete's result is what is returned.
            sSQL = "DELETE FROM MyInternCode"
            sSQL &= " Where GRUPPE='QKARTE'"
            sSQL &= " And ID='" & Replace(pKarteID, "'", "''") & "'"
            sErr = Db.DbsExecuteNoneQuery(sSQL, connectString)
        End If

        Return sErr

    End Function

End Class
End Namespace
